namespace UFIDA.Retail.ControlPanel.Forms
{
    partial class FrmNewLogin
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmNewLogin));
            this.btnChangePwd = new UFIDA.Retail.Components.UButton();
            this.btnLogin = new UFIDA.Retail.Components.UButton();
            this.txtPwd = new UFIDA.Retail.Components.UTextBox();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.keyboardButton1 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.keyboardButton2 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.keyboardButton3 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.keyboardButton4 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.btnCancel = new UFIDA.Retail.Components.UButton();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.panel1 = new System.Windows.Forms.Panel();
            this.lblLanguage = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.panelLanguage = new System.Windows.Forms.FlowLayoutPanel();
            this.keyboardButton5 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.keyboardButton6 = new UFIDA.Retail.NewComponents.KeyboardButton();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.gpSquad = new System.Windows.Forms.FlowLayoutPanel();
            this.CopyRight = new System.Windows.Forms.Label();
            this.flowLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.panel2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panelLanguage.SuspendLayout();
            this.SuspendLayout();
            // 
            // btnChangePwd
            // 
            this.btnChangePwd.AutoSizeWithBackgroudImage = false;
            this.btnChangePwd.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.operBtn;
            this.btnChangePwd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnChangePwd.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnChangePwd.BorderSize = 1F;
            this.btnChangePwd.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnChangePwd.DisabledBackgroundImage = null;
            this.btnChangePwd.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnChangePwd.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnChangePwd.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnChangePwd.GroupName = "";
            this.btnChangePwd.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnChangePwd.HightLightBackgroundImage = null;
            this.btnChangePwd.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnChangePwd.HightLightFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnChangePwd.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnChangePwd.Image = null;
            this.btnChangePwd.IsHightLight = false;
            this.btnChangePwd.IsLinearGradientBack = false;
            this.btnChangePwd.IsRoundCorner = false;
            this.btnChangePwd.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnChangePwd.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnChangePwd.LinearGradientScale = 1F;
            this.btnChangePwd.Location = new System.Drawing.Point(312, 103);
            this.btnChangePwd.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnChangePwd.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.operBtn_a;
            this.btnChangePwd.MouseDownFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnChangePwd.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnChangePwd.MouseEnterBackgroundImage = null;
            this.btnChangePwd.Name = "btnChangePwd";
            this.btnChangePwd.Size = new System.Drawing.Size(70, 31);
            this.btnChangePwd.TabIndex = 2;
            this.btnChangePwd.Text = "修改密码";
            this.btnChangePwd.TextImagePadding = 0;
            this.btnChangePwd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnChangePwd.TextWrap = true;
            this.btnChangePwd.Title = "";
            this.btnChangePwd.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnChangePwd.ToolTips = "";
            this.btnChangePwd.VKCode = ((short)(0));
            this.btnChangePwd.Click += new System.EventHandler(this.btnChangePwd_Click);
            // 
            // btnLogin
            // 
            this.btnLogin.AutoSizeWithBackgroudImage = false;
            this.btnLogin.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.loginBtn_bg;
            this.btnLogin.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnLogin.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnLogin.BorderSize = 1F;
            this.btnLogin.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnLogin.DisabledBackgroundImage = null;
            this.btnLogin.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnLogin.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnLogin.ForeColor = System.Drawing.Color.White;
            this.btnLogin.GroupName = "";
            this.btnLogin.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnLogin.HightLightBackgroundImage = null;
            this.btnLogin.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnLogin.HightLightFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnLogin.HightLightForeColor = System.Drawing.Color.White;
            this.btnLogin.Image = null;
            this.btnLogin.IsHightLight = false;
            this.btnLogin.IsLinearGradientBack = false;
            this.btnLogin.IsRoundCorner = false;
            this.btnLogin.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnLogin.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnLogin.LinearGradientScale = 1F;
            this.btnLogin.Location = new System.Drawing.Point(215, 103);
            this.btnLogin.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnLogin.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.loginBtn_bg_a;
            this.btnLogin.MouseDownFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnLogin.MouseDownForeColor = System.Drawing.Color.White;
            this.btnLogin.MouseEnterBackgroundImage = null;
            this.btnLogin.Name = "btnLogin";
            this.btnLogin.Size = new System.Drawing.Size(91, 31);
            this.btnLogin.TabIndex = 1;
            this.btnLogin.Text = "登录(&O)";
            this.btnLogin.TextImagePadding = 0;
            this.btnLogin.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnLogin.TextWrap = true;
            this.btnLogin.Title = "";
            this.btnLogin.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnLogin.ToolTips = "";
            this.btnLogin.VKCode = ((short)(0));
            this.btnLogin.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // txtPwd
            // 
            this.txtPwd.BackColor = System.Drawing.SystemColors.Window;
            this.txtPwd.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(36)))), ((int)(((byte)(85)))), ((int)(((byte)(154)))));
            this.txtPwd.BorderSize = 1;
            this.txtPwd.ForeColor = System.Drawing.SystemColors.WindowText;
            this.txtPwd.GotFocusBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(36)))), ((int)(((byte)(85)))), ((int)(((byte)(154)))));
            this.txtPwd.Location = new System.Drawing.Point(42, 106);
            this.txtPwd.Name = "txtPwd";
            this.txtPwd.Size = new System.Drawing.Size(167, 25);
            this.txtPwd.TabIndex = 0;
            this.txtPwd.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtPwd_KeyDown);
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.BackColor = System.Drawing.Color.Transparent;
            this.flowLayoutPanel1.Controls.Add(this.keyboardButton1);
            this.flowLayoutPanel1.Controls.Add(this.keyboardButton2);
            this.flowLayoutPanel1.Controls.Add(this.keyboardButton3);
            this.flowLayoutPanel1.Controls.Add(this.keyboardButton4);
            this.flowLayoutPanel1.Location = new System.Drawing.Point(81, 312);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(400, 120);
            this.flowLayoutPanel1.TabIndex = 1;
            // 
            // keyboardButton1
            // 
            this.keyboardButton1.AntiAlias = true;
            this.keyboardButton1.Checked = false;
            this.keyboardButton1.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton1.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton1.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton1.Location = new System.Drawing.Point(3, 3);
            this.keyboardButton1.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton1.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton1.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton1.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton1.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton1.Name = "keyboardButton1";
            this.keyboardButton1.ShowFocusRectangle = true;
            this.keyboardButton1.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton1.TabIndex = 0;
            this.keyboardButton1.Text = "keyboardButton1";
            this.keyboardButton1.UseVisualStyleBackColor = true;
            this.keyboardButton1.VKCode = ((short)(0));
            // 
            // keyboardButton2
            // 
            this.keyboardButton2.AntiAlias = true;
            this.keyboardButton2.Checked = false;
            this.keyboardButton2.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton2.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton2.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton2.Location = new System.Drawing.Point(100, 3);
            this.keyboardButton2.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton2.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton2.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton2.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton2.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton2.Name = "keyboardButton2";
            this.keyboardButton2.ShowFocusRectangle = true;
            this.keyboardButton2.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton2.TabIndex = 0;
            this.keyboardButton2.Text = "keyboardButton1";
            this.keyboardButton2.UseVisualStyleBackColor = true;
            this.keyboardButton2.VKCode = ((short)(0));
            // 
            // keyboardButton3
            // 
            this.keyboardButton3.AntiAlias = true;
            this.keyboardButton3.Checked = false;
            this.keyboardButton3.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton3.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton3.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton3.Location = new System.Drawing.Point(197, 3);
            this.keyboardButton3.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton3.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton3.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton3.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton3.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton3.Name = "keyboardButton3";
            this.keyboardButton3.ShowFocusRectangle = true;
            this.keyboardButton3.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton3.TabIndex = 0;
            this.keyboardButton3.Text = "keyboardButton1";
            this.keyboardButton3.UseVisualStyleBackColor = true;
            this.keyboardButton3.VKCode = ((short)(0));
            // 
            // keyboardButton4
            // 
            this.keyboardButton4.AntiAlias = true;
            this.keyboardButton4.Checked = false;
            this.keyboardButton4.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton4.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton4.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton4.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton4.Location = new System.Drawing.Point(294, 3);
            this.keyboardButton4.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton4.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton4.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton4.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton4.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton4.Name = "keyboardButton4";
            this.keyboardButton4.ShowFocusRectangle = true;
            this.keyboardButton4.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton4.TabIndex = 0;
            this.keyboardButton4.Text = "keyboardButton1";
            this.keyboardButton4.UseVisualStyleBackColor = true;
            this.keyboardButton4.VKCode = ((short)(0));
            // 
            // btnCancel
            // 
            this.btnCancel.AutoSizeWithBackgroudImage = false;
            this.btnCancel.BackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.operBtn;
            this.btnCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnCancel.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.BorderSize = 1F;
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.DisabledBackgroundImage = null;
            this.btnCancel.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnCancel.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCancel.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel.GroupName = "";
            this.btnCancel.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel.HightLightBackgroundImage = null;
            this.btnCancel.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnCancel.HightLightFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCancel.HightLightForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel.Image = null;
            this.btnCancel.IsHightLight = false;
            this.btnCancel.IsLinearGradientBack = false;
            this.btnCancel.IsRoundCorner = false;
            this.btnCancel.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnCancel.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnCancel.LinearGradientScale = 1F;
            this.btnCancel.Location = new System.Drawing.Point(388, 103);
            this.btnCancel.MouseDownBackColor = System.Drawing.SystemColors.Control;
            this.btnCancel.MouseDownBackgroundImage = global::UFIDA.Retail.ControlPanel.Properties.Resources.operBtn_a;
            this.btnCancel.MouseDownFont = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnCancel.MouseDownForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.btnCancel.MouseEnterBackgroundImage = null;
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(70, 31);
            this.btnCancel.TabIndex = 3;
            this.btnCancel.Text = "退出(&C)";
            this.btnCancel.TextImagePadding = 0;
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnCancel.TextWrap = true;
            this.btnCancel.Title = "";
            this.btnCancel.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnCancel.ToolTips = "";
            this.btnCancel.VKCode = ((short)(0));
            this.btnCancel.MouseClick += new System.Windows.Forms.MouseEventHandler(this.btnCancel_MouseClick);
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackColor = System.Drawing.Color.Transparent;
            this.pictureBox1.Image = global::UFIDA.Retail.ControlPanel.Properties.Resources.LoginLogo;
            this.pictureBox1.Location = new System.Drawing.Point(108, 5);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(355, 193);
            this.pictureBox1.TabIndex = 24;
            this.pictureBox1.TabStop = false;
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.Color.Transparent;
            this.panel2.Controls.Add(this.panel1);
            this.panel2.Controls.Add(this.label3);
            this.panel2.Controls.Add(this.label2);
            this.panel2.Controls.Add(this.gpSquad);
            this.panel2.Controls.Add(this.flowLayoutPanel1);
            this.panel2.Controls.Add(this.pictureBox1);
            this.panel2.Location = new System.Drawing.Point(25, 2);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(571, 763);
            this.panel2.TabIndex = 26;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.lblLanguage);
            this.panel1.Controls.Add(this.label4);
            this.panel1.Controls.Add(this.btnCancel);
            this.panel1.Controls.Add(this.panelLanguage);
            this.panel1.Controls.Add(this.txtPwd);
            this.panel1.Controls.Add(this.btnLogin);
            this.panel1.Controls.Add(this.btnChangePwd);
            this.panel1.Location = new System.Drawing.Point(44, 438);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(482, 138);
            this.panel1.TabIndex = 27;
            // 
            // lblLanguage
            // 
            this.lblLanguage.AutoSize = true;
            this.lblLanguage.Font = new System.Drawing.Font("宋体", 10F);
            this.lblLanguage.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.lblLanguage.Location = new System.Drawing.Point(25, 4);
            this.lblLanguage.Name = "lblLanguage";
            this.lblLanguage.Size = new System.Drawing.Size(119, 14);
            this.lblLanguage.TabIndex = 26;
            this.lblLanguage.Text = "请选择区域语言：";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Font = new System.Drawing.Font("宋体", 10F);
            this.label4.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.label4.Location = new System.Drawing.Point(25, 86);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(91, 14);
            this.label4.TabIndex = 26;
            this.label4.Text = "请输入密码：";
            // 
            // panelLanguage
            // 
            this.panelLanguage.BackColor = System.Drawing.Color.Transparent;
            this.panelLanguage.Controls.Add(this.keyboardButton5);
            this.panelLanguage.Controls.Add(this.keyboardButton6);
            this.panelLanguage.Location = new System.Drawing.Point(39, 21);
            this.panelLanguage.Name = "panelLanguage";
            this.panelLanguage.Size = new System.Drawing.Size(400, 59);
            this.panelLanguage.TabIndex = 1;
            // 
            // keyboardButton5
            // 
            this.keyboardButton5.AntiAlias = true;
            this.keyboardButton5.Checked = false;
            this.keyboardButton5.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton5.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton5.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton5.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton5.Location = new System.Drawing.Point(3, 3);
            this.keyboardButton5.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton5.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton5.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton5.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton5.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton5.Name = "keyboardButton5";
            this.keyboardButton5.ShowFocusRectangle = true;
            this.keyboardButton5.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton5.TabIndex = 0;
            this.keyboardButton5.Text = "keyboardButton1";
            this.keyboardButton5.UseVisualStyleBackColor = true;
            this.keyboardButton5.VKCode = ((short)(0));
            // 
            // keyboardButton6
            // 
            this.keyboardButton6.AntiAlias = true;
            this.keyboardButton6.Checked = false;
            this.keyboardButton6.DefaultBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(59)))), ((int)(((byte)(97)))), ((int)(((byte)(156)))));
            this.keyboardButton6.DefaultEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(154)))), ((int)(((byte)(187)))), ((int)(((byte)(234)))));
            this.keyboardButton6.DefaultStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(214)))), ((int)(((byte)(230)))), ((int)(((byte)(251)))));
            this.keyboardButton6.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyboardButton6.Location = new System.Drawing.Point(100, 3);
            this.keyboardButton6.MouseDownEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(199)))), ((int)(((byte)(131)))));
            this.keyboardButton6.MouseDownStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(254)))), ((int)(((byte)(151)))), ((int)(((byte)(84)))));
            this.keyboardButton6.MouseEnterBorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(128)))));
            this.keyboardButton6.MouseEnterEndColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(213)))), ((int)(((byte)(152)))));
            this.keyboardButton6.MouseEnterStartColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(240)))), ((int)(((byte)(197)))));
            this.keyboardButton6.Name = "keyboardButton6";
            this.keyboardButton6.ShowFocusRectangle = true;
            this.keyboardButton6.Size = new System.Drawing.Size(91, 47);
            this.keyboardButton6.TabIndex = 0;
            this.keyboardButton6.Text = "keyboardButton1";
            this.keyboardButton6.UseVisualStyleBackColor = true;
            this.keyboardButton6.VKCode = ((short)(0));
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("宋体", 10F);
            this.label3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.label3.Location = new System.Drawing.Point(67, 296);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(105, 14);
            this.label3.TabIndex = 26;
            this.label3.Text = "请选择操作员：";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("宋体", 10F);
            this.label2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(108)))), ((int)(((byte)(175)))));
            this.label2.Location = new System.Drawing.Point(67, 216);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(91, 14);
            this.label2.TabIndex = 26;
            this.label2.Text = "请选择班次：";
            // 
            // gpSquad
            // 
            this.gpSquad.BackColor = System.Drawing.Color.Transparent;
            this.gpSquad.Location = new System.Drawing.Point(81, 234);
            this.gpSquad.Name = "gpSquad";
            this.gpSquad.Size = new System.Drawing.Size(422, 55);
            this.gpSquad.TabIndex = 1;
            // 
            // CopyRight
            // 
            this.CopyRight.BackColor = System.Drawing.Color.Transparent;
            this.CopyRight.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(70)))), ((int)(((byte)(118)))), ((int)(((byte)(166)))));
            this.CopyRight.Location = new System.Drawing.Point(139, 734);
            this.CopyRight.Name = "CopyRight";
            this.CopyRight.Size = new System.Drawing.Size(320, 14);
            this.CopyRight.TabIndex = 27;
            this.CopyRight.Text = "34124314123412341232142341";
            this.CopyRight.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // FrmNewLogin
            // 
            this.AcceptButton = this.btnLogin;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(1024, 768);
            this.ControlBox = false;
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.CopyRight);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.Name = "FrmNewLogin";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "系统登录";
            this.Load += new System.EventHandler(this.FrmLogin_Load);
            this.Shown += new System.EventHandler(this.FrmNewLogin_Shown);
            this.Activated += new System.EventHandler(this.FrmNewLogin_Activated);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.FrmNewLogin_FormClosed);
            this.flowLayoutPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panelLanguage.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private UFIDA.Retail.Components.UTextBox txtPwd;
        private UFIDA.Retail.Components.UButton btnLogin;
        private UFIDA.Retail.Components.UButton btnCancel;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.FlowLayoutPanel gpSquad;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton1;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton2;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton3;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton4;
        private System.Windows.Forms.Label lblLanguage;
        private System.Windows.Forms.FlowLayoutPanel panelLanguage;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton5;
        private UFIDA.Retail.NewComponents.KeyboardButton keyboardButton6;
        private System.Windows.Forms.Label CopyRight;
        private UFIDA.Retail.Components.UButton btnChangePwd;
        private System.Windows.Forms.Panel panel1;
    }
}
