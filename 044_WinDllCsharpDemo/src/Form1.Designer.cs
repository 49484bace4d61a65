namespace WinDllCsharpDemo
{
    partial class Form1
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem 菜单ToolStripMenuItem;
        private DBdemoDataSet dBdemoDataSet;
        private System.Windows.Forms.BindingSource tBOperateTypeBindingSource;
        private WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_OperateTypeTableAdapter tB_OperateTypeTableAdapter;
        private System.Windows.Forms.BindingSource tBTransTypeBindingSource;
        private WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_TransTypeTableAdapter tB_TransTypeTableAdapter;
        private System.Windows.Forms.BindingSource tBCardTypeBindingSource;
        private WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_CardTypeTableAdapter tB_CardTypeTableAdapter;
        private WinDllCsharpDemo.DBdemoDataSetTableAdapters.TableAdapterManager tableAdapterManager;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem 快速交易ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 详细交易ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 交易日志ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 交易设置ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 报文分析ToolStripMenuItem;
        private System.Windows.Forms.TabPage tabPage5;
        private System.Windows.Forms.Label label_PacketType_Chioce;
        private System.Windows.Forms.Label label_GLQ_Choice;
        private System.Windows.Forms.Button button_PacketInClear;
        private System.Windows.Forms.Label label_PacketIn;
        private System.Windows.Forms.Panel panel_GLQ_BorT;
        private System.Windows.Forms.RadioButton radioButton_GLQB;
        private System.Windows.Forms.RadioButton radioButton_GLQT;
        private System.Windows.Forms.Panel panel_DorP;
        private System.Windows.Forms.RadioButton radioButton_PosToDll;
        private System.Windows.Forms.RadioButton radioButton_DllToPos;
        private System.Windows.Forms.RadioButton radioButton_CashToDll;
        private System.Windows.Forms.RadioButton radioButton_DllToCash;
        private System.Windows.Forms.Button button_TabPage5_OK;
        private System.Windows.Forms.TextBox textBox_PacketIn;
        private System.Windows.Forms.TabPage tabPage4;
        private System.Windows.Forms.Button button_TB4_SubNewSet;
        private System.Windows.Forms.TabPage tabPage3;
        private System.Windows.Forms.Button button_LogClear;
        private System.Windows.Forms.ListBox listBox_TransLog;
        private System.Windows.Forms.TabPage tabPage2;
        private System.Windows.Forms.Label label_TransTypeCode;
        private System.Windows.Forms.Label label_OperateTypeCode;
        private System.Windows.Forms.Label label_CardTypeCode;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button button_OK;
        private System.Windows.Forms.CheckBox checkBox_SelectAll;
        private System.Windows.Forms.CheckBox checkBox_Reserved;
        private System.Windows.Forms.CheckBox checkBox_VoidCashTraceNo;
        private System.Windows.Forms.CheckBox checkBox_CashTraceNo;
        private System.Windows.Forms.CheckBox checkBox_Amount;
        private System.Windows.Forms.CheckBox checkBox_CasherNo;
        private System.Windows.Forms.CheckBox checkBox_CashregNo;
        private System.Windows.Forms.CheckBox checkBox_CardType;
        private System.Windows.Forms.CheckBox checkBox_TransType;
        private System.Windows.Forms.CheckBox checkBox_OperateType;
        private System.Windows.Forms.TextBox textBox_Reserved;
        private System.Windows.Forms.TextBox textBox_VoidCashTraceNo;
        private System.Windows.Forms.TextBox textBox_CashTraceNo;
        private System.Windows.Forms.TextBox textBox_Amount;
        private System.Windows.Forms.TextBox textBox_CasherNo;
        private System.Windows.Forms.TextBox textBox_CashregNo;
        private System.Windows.Forms.ComboBox comboBox_CardType;
        private System.Windows.Forms.ComboBox comboBox_TransType;
        private System.Windows.Forms.ComboBox comboBox_OperateType;
        private System.Windows.Forms.TabPage tabPage1;
        private System.Windows.Forms.PictureBox pictureBox4;
        private System.Windows.Forms.PictureBox pictureBox3;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.TabControl tabControl_Trans;
        private System.Windows.Forms.ToolStripMenuItem 操作类型ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 交易类型ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 卡类型ToolStripMenuItem;
        private System.Windows.Forms.Label label8_TP4;
        private System.Windows.Forms.Label label3_TP4;
        private System.Windows.Forms.Label label2_TP4;
        private System.Windows.Forms.Label label1_TP4;
        private System.Windows.Forms.ComboBox comboBox_TP4_COM;
        private System.Windows.Forms.Label label7_TP4;
        private System.Windows.Forms.Label label6_TP4;
        private System.Windows.Forms.Label label5_TP4;
        private System.Windows.Forms.Label label4_TP4;
        private System.Windows.Forms.Panel panel7_TP4;
        private System.Windows.Forms.Panel panel6_TP4;
        private System.Windows.Forms.Panel panel5_TP4;
        private System.Windows.Forms.Panel panel4_TP4;
        private System.Windows.Forms.Panel panel3_TP4;
        private System.Windows.Forms.Panel panel2_TP4;
        private System.Windows.Forms.Panel panel1_TP4;
        private System.Windows.Forms.RadioButton radioButton2_TP4_GLQ;
        private System.Windows.Forms.RadioButton radioButton1_TP4_GLQ;
        private System.Windows.Forms.RadioButton radioButton2_TP4_TranLog;
        private System.Windows.Forms.RadioButton radioButton1_TP4_TranLog;
        private System.Windows.Forms.RadioButton radioButton2_TP4_HexLog;
        private System.Windows.Forms.RadioButton radioButton1_TP4_HexLog;
        private System.Windows.Forms.RadioButton radioButton2_TP4_Scanf;
        private System.Windows.Forms.RadioButton radioButton1_TP4_Scanf;
        private System.Windows.Forms.RadioButton radioButton2_TP4_COMDEF_Card;
        private System.Windows.Forms.RadioButton radioButton1_TP4_COMDEF_Card;
        private System.Windows.Forms.RadioButton radioButton2_TP4_COMDEF;
        private System.Windows.Forms.RadioButton radioButton1_TP4_COMDEF;
        private System.Windows.Forms.RadioButton radioButton1_TP4_Card;
        private System.Windows.Forms.RadioButton radioButton2_TP4_Card;
        private System.Windows.Forms.Button button_TP4_GetCurSet;
        private System.Windows.Forms.Button button_LogSave;
        private System.Windows.Forms.ToolStripMenuItem 帮助ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 使用说明ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 注册ToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem 关于ToolStripMenuItem;
        private System.Windows.Forms.Button button_TP4_MatCurSet;
        private System.Windows.Forms.Label label9_TP4;
        private System.Windows.Forms.Label label11_TP4;
        private System.Windows.Forms.Label label10_TP4;
        private System.Windows.Forms.BindingSource tPCardIpPortBindingSource;
        private System.Windows.Forms.ComboBox comboBox_TP4_IP;
        private System.Windows.Forms.ComboBox comboBox_TP4_Port;
        private System.Windows.Forms.Label label12_TP4;
        private System.Windows.Forms.Label label13_TP4;
        private System.Windows.Forms.ComboBox comboBox_TP4_CardTypeCode;
        private System.Windows.Forms.ComboBox comboBox_TP4_CardType;
        private System.Windows.Forms.Label label15_TP4;
        private System.Windows.Forms.Label label_Temp;
        private System.Windows.Forms.LinkLabel linkLabel_Temp;
        private System.Windows.Forms.Button button_RS232_Void;
        private System.Windows.Forms.Button button_RS232_Sale;
        private System.Windows.Forms.Button button_RS232_Settle;
        private System.Windows.Forms.Button button_RS232_Login;
        private System.Windows.Forms.Button button_RS232_Init;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button button_RS232_Refound;
        private System.Windows.Forms.Label label_Net_choice;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.RadioButton radioButton_Net;
        private System.Windows.Forms.RadioButton radioButton_RS232;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.RadioButton radioButton_TP1_ShowTransLog_0;
        private System.Windows.Forms.RadioButton radioButton_TP1_ShowTransLog_1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.RadioButton radioButton1;
        private System.Windows.Forms.RadioButton radioButton2;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.RadioButton radioButton_TP2_ShowTransLog_0;
        private System.Windows.Forms.RadioButton radioButton_TP2_ShowTransLog_1;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button button_NET_Refound;
        private System.Windows.Forms.Button button_NET_Void;
        private System.Windows.Forms.Button button_NET_Sale;

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary>
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.tBTransTypeBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.dBdemoDataSet = new WinDllCsharpDemo.DBdemoDataSet();
            this.tBOperateTypeBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.tBCardTypeBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.菜单ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.操作类型ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.交易类型ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.卡类型ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.快速交易ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.详细交易ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.交易日志ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.交易设置ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.报文分析ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.帮助ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.使用说明ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.注册ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.关于ToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.tB_OperateTypeTableAdapter = new WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_OperateTypeTableAdapter();
            this.tB_TransTypeTableAdapter = new WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_TransTypeTableAdapter();
            this.tB_CardTypeTableAdapter = new WinDllCsharpDemo.DBdemoDataSetTableAdapters.TB_CardTypeTableAdapter();
            this.tableAdapterManager = new WinDllCsharpDemo.DBdemoDataSetTableAdapters.TableAdapterManager();
            this.tabPage5 = new System.Windows.Forms.TabPage();
            this.label_Net_choice = new System.Windows.Forms.Label();
            this.panel1 = new System.Windows.Forms.Panel();
            this.radioButton_Net = new System.Windows.Forms.RadioButton();
            this.radioButton_RS232 = new System.Windows.Forms.RadioButton();
            this.label_PacketType_Chioce = new System.Windows.Forms.Label();
            this.label_GLQ_Choice = new System.Windows.Forms.Label();
            this.button_PacketInClear = new System.Windows.Forms.Button();
            this.label_PacketIn = new System.Windows.Forms.Label();
            this.panel_GLQ_BorT = new System.Windows.Forms.Panel();
            this.radioButton_GLQB = new System.Windows.Forms.RadioButton();
            this.radioButton_GLQT = new System.Windows.Forms.RadioButton();
            this.panel_DorP = new System.Windows.Forms.Panel();
            this.radioButton_PosToDll = new System.Windows.Forms.RadioButton();
            this.radioButton_DllToPos = new System.Windows.Forms.RadioButton();
            this.radioButton_CashToDll = new System.Windows.Forms.RadioButton();
            this.radioButton_DllToCash = new System.Windows.Forms.RadioButton();
            this.button_TabPage5_OK = new System.Windows.Forms.Button();
            this.textBox_PacketIn = new System.Windows.Forms.TextBox();
            this.tabPage4 = new System.Windows.Forms.TabPage();
            this.linkLabel_Temp = new System.Windows.Forms.LinkLabel();
            this.label_Temp = new System.Windows.Forms.Label();
            this.label15_TP4 = new System.Windows.Forms.Label();
            this.label12_TP4 = new System.Windows.Forms.Label();
            this.label13_TP4 = new System.Windows.Forms.Label();
            this.comboBox_TP4_CardTypeCode = new System.Windows.Forms.ComboBox();
            this.comboBox_TP4_CardType = new System.Windows.Forms.ComboBox();
            this.comboBox_TP4_IP = new System.Windows.Forms.ComboBox();
            this.comboBox_TP4_Port = new System.Windows.Forms.ComboBox();
            this.label11_TP4 = new System.Windows.Forms.Label();
            this.label10_TP4 = new System.Windows.Forms.Label();
            this.label9_TP4 = new System.Windows.Forms.Label();
            this.button_TP4_MatCurSet = new System.Windows.Forms.Button();
            this.button_TP4_GetCurSet = new System.Windows.Forms.Button();
            this.panel7_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_TranLog = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_TranLog = new System.Windows.Forms.RadioButton();
            this.panel6_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_HexLog = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_HexLog = new System.Windows.Forms.RadioButton();
            this.panel5_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_Scanf = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_Scanf = new System.Windows.Forms.RadioButton();
            this.panel4_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_COMDEF_Card = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_COMDEF_Card = new System.Windows.Forms.RadioButton();
            this.panel3_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_COMDEF = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_COMDEF = new System.Windows.Forms.RadioButton();
            this.panel2_TP4 = new System.Windows.Forms.Panel();
            this.radioButton1_TP4_Card = new System.Windows.Forms.RadioButton();
            this.radioButton2_TP4_Card = new System.Windows.Forms.RadioButton();
            this.panel1_TP4 = new System.Windows.Forms.Panel();
            this.radioButton2_TP4_GLQ = new System.Windows.Forms.RadioButton();
            this.radioButton1_TP4_GLQ = new System.Windows.Forms.RadioButton();
            this.label7_TP4 = new System.Windows.Forms.Label();
            this.label6_TP4 = new System.Windows.Forms.Label();
            this.label5_TP4 = new System.Windows.Forms.Label();
            this.label4_TP4 = new System.Windows.Forms.Label();
            this.label3_TP4 = new System.Windows.Forms.Label();
            this.label2_TP4 = new System.Windows.Forms.Label();
            this.label1_TP4 = new System.Windows.Forms.Label();
            this.comboBox_TP4_COM = new System.Windows.Forms.ComboBox();
            this.label8_TP4 = new System.Windows.Forms.Label();
            this.button_TB4_SubNewSet = new System.Windows.Forms.Button();
            this.tPCardIpPortBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.tabPage3 = new System.Windows.Forms.TabPage();
            this.button_LogSave = new System.Windows.Forms.Button();
            this.button_LogClear = new System.Windows.Forms.Button();
            this.listBox_TransLog = new System.Windows.Forms.ListBox();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.panel3 = new System.Windows.Forms.Panel();
            this.radioButton_TP2_ShowTransLog_0 = new System.Windows.Forms.RadioButton();
            this.radioButton_TP2_ShowTransLog_1 = new System.Windows.Forms.RadioButton();
            this.label4 = new System.Windows.Forms.Label();
            this.label_TransTypeCode = new System.Windows.Forms.Label();
            this.label_OperateTypeCode = new System.Windows.Forms.Label();
            this.label_CardTypeCode = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.button_OK = new System.Windows.Forms.Button();
            this.checkBox_SelectAll = new System.Windows.Forms.CheckBox();
            this.checkBox_Reserved = new System.Windows.Forms.CheckBox();
            this.checkBox_VoidCashTraceNo = new System.Windows.Forms.CheckBox();
            this.checkBox_CashTraceNo = new System.Windows.Forms.CheckBox();
            this.checkBox_Amount = new System.Windows.Forms.CheckBox();
            this.checkBox_CasherNo = new System.Windows.Forms.CheckBox();
            this.checkBox_CashregNo = new System.Windows.Forms.CheckBox();
            this.checkBox_CardType = new System.Windows.Forms.CheckBox();
            this.checkBox_TransType = new System.Windows.Forms.CheckBox();
            this.checkBox_OperateType = new System.Windows.Forms.CheckBox();
            this.textBox_Reserved = new System.Windows.Forms.TextBox();
            this.textBox_VoidCashTraceNo = new System.Windows.Forms.TextBox();
            this.textBox_CashTraceNo = new System.Windows.Forms.TextBox();
            this.textBox_Amount = new System.Windows.Forms.TextBox();
            this.textBox_CasherNo = new System.Windows.Forms.TextBox();
            this.textBox_CashregNo = new System.Windows.Forms.TextBox();
            this.comboBox_CardType = new System.Windows.Forms.ComboBox();
            this.comboBox_TransType = new System.Windows.Forms.ComboBox();
            this.comboBox_OperateType = new System.Windows.Forms.ComboBox();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.label5 = new System.Windows.Forms.Label();
            this.button_NET_Refound = new System.Windows.Forms.Button();
            this.button_NET_Void = new System.Windows.Forms.Button();
            this.button_NET_Sale = new System.Windows.Forms.Button();
            this.panel2 = new System.Windows.Forms.Panel();
            this.radioButton_TP1_ShowTransLog_0 = new System.Windows.Forms.RadioButton();
            this.radioButton_TP1_ShowTransLog_1 = new System.Windows.Forms.RadioButton();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.button_RS232_Refound = new System.Windows.Forms.Button();
            this.button_RS232_Void = new System.Windows.Forms.Button();
            this.button_RS232_Sale = new System.Windows.Forms.Button();
            this.button_RS232_Settle = new System.Windows.Forms.Button();
            this.button_RS232_Login = new System.Windows.Forms.Button();
            this.button_RS232_Init = new System.Windows.Forms.Button();
            this.pictureBox4 = new System.Windows.Forms.PictureBox();
            this.pictureBox3 = new System.Windows.Forms.PictureBox();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.tabControl_Trans = new System.Windows.Forms.TabControl();
            this.radioButton1 = new System.Windows.Forms.RadioButton();
            this.radioButton2 = new System.Windows.Forms.RadioButton();
            ((System.ComponentModel.ISupportInitialize)(this.tBTransTypeBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dBdemoDataSet)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.tBOperateTypeBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.tBCardTypeBindingSource)).BeginInit();
            this.menuStrip1.SuspendLayout();
            this.tabPage5.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel_GLQ_BorT.SuspendLayout();
            this.panel_DorP.SuspendLayout();
            this.tabPage4.SuspendLayout();
            this.panel7_TP4.SuspendLayout();
            this.panel6_TP4.SuspendLayout();
            this.panel5_TP4.SuspendLayout();
            this.panel4_TP4.SuspendLayout();
            this.panel3_TP4.SuspendLayout();
            this.panel2_TP4.SuspendLayout();
            this.panel1_TP4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tPCardIpPortBindingSource)).BeginInit();
            this.tabPage3.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.panel3.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.panel2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.tabControl_Trans.SuspendLayout();
            this.SuspendLayout();
            // 
            // tBTransTypeBindingSource
            // 
            this.tBTransTypeBindingSource.DataMember = "TB_TransType";
            this.tBTransTypeBindingSource.DataSource = this.dBdemoDataSet;
            // 
            // dBdemoDataSet
            // 
            this.dBdemoDataSet.DataSetName = "DBdemoDataSet";
            this.dBdemoDataSet.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema;
            // 
            // tBOperateTypeBindingSource
            // 
            this.tBOperateTypeBindingSource.DataMember = "TB_OperateType";
            this.tBOperateTypeBindingSource.DataSource = this.dBdemoDataSet;
            // 
            // tBCardTypeBindingSource
            // 
            this.tBCardTypeBindingSource.DataMember = "TB_CardType";
            this.tBCardTypeBindingSource.DataSource = this.dBdemoDataSet;
            // 
            // menuStrip1
            // 
            this.menuStrip1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(192)))), ((int)(((byte)(255)))));
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.菜单ToolStripMenuItem,
            this.toolStripMenuItem1,
            this.帮助ToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(624, 25);
            this.menuStrip1.TabIndex = 19;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // 菜单ToolStripMenuItem
            // 
            this.菜单ToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.操作类型ToolStripMenuItem,
            this.交易类型ToolStripMenuItem,
            this.卡类型ToolStripMenuItem});
            this.菜单ToolStripMenuItem.Name = "菜单ToolStripMenuItem";
            this.菜单ToolStripMenuItem.Size = new System.Drawing.Size(44, 21);
            this.菜单ToolStripMenuItem.Text = "设置";
            // 
            // 操作类型ToolStripMenuItem
            // 
            this.操作类型ToolStripMenuItem.Name = "操作类型ToolStripMenuItem";
            this.操作类型ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.操作类型ToolStripMenuItem.Text = "操作类型";
            this.操作类型ToolStripMenuItem.Click += new System.EventHandler(this.操作类型ToolStripMenuItem_Click);
            // 
            // 交易类型ToolStripMenuItem
            // 
            this.交易类型ToolStripMenuItem.Name = "交易类型ToolStripMenuItem";
            this.交易类型ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.交易类型ToolStripMenuItem.Text = "交易类型";
            this.交易类型ToolStripMenuItem.Click += new System.EventHandler(this.交易类型ToolStripMenuItem_Click);
            // 
            // 卡类型ToolStripMenuItem
            // 
            this.卡类型ToolStripMenuItem.Name = "卡类型ToolStripMenuItem";
            this.卡类型ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.卡类型ToolStripMenuItem.Text = "卡类型";
            this.卡类型ToolStripMenuItem.Click += new System.EventHandler(this.卡类型ToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.快速交易ToolStripMenuItem,
            this.详细交易ToolStripMenuItem,
            this.交易日志ToolStripMenuItem,
            this.交易设置ToolStripMenuItem,
            this.报文分析ToolStripMenuItem});
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(44, 21);
            this.toolStripMenuItem1.Text = "查看";
            // 
            // 快速交易ToolStripMenuItem
            // 
            this.快速交易ToolStripMenuItem.Name = "快速交易ToolStripMenuItem";
            this.快速交易ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.快速交易ToolStripMenuItem.Text = "快速交易";
            this.快速交易ToolStripMenuItem.Click += new System.EventHandler(this.快速交易ToolStripMenuItem_Click);
            // 
            // 详细交易ToolStripMenuItem
            // 
            this.详细交易ToolStripMenuItem.Name = "详细交易ToolStripMenuItem";
            this.详细交易ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.详细交易ToolStripMenuItem.Text = "详细交易";
            this.详细交易ToolStripMenuItem.Click += new System.EventHandler(this.详细交易ToolStripMenuItem_Click);
            // 
            // 交易日志ToolStripMenuItem
            // 
            this.交易日志ToolStripMenuItem.Name = "交易日志ToolStripMenuItem";
            this.交易日志ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.交易日志ToolStripMenuItem.Text = "交易日志";
            this.交易日志ToolStripMenuItem.Click += new System.EventHandler(this.交易日志ToolStripMenuItem_Click);
            // 
            // 交易设置ToolStripMenuItem
            // 
            this.交易设置ToolStripMenuItem.Name = "交易设置ToolStripMenuItem";
            this.交易设置ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.交易设置ToolStripMenuItem.Text = "交易设置";
            this.交易设置ToolStripMenuItem.Click += new System.EventHandler(this.交易设置ToolStripMenuItem_Click);
            // 
            // 报文分析ToolStripMenuItem
            // 
            this.报文分析ToolStripMenuItem.Name = "报文分析ToolStripMenuItem";
            this.报文分析ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.报文分析ToolStripMenuItem.Text = "报文分析";
            this.报文分析ToolStripMenuItem.Click += new System.EventHandler(this.报文分析ToolStripMenuItem_Click);
            // 
            // 帮助ToolStripMenuItem
            // 
            this.帮助ToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.使用说明ToolStripMenuItem,
            this.注册ToolStripMenuItem,
            this.关于ToolStripMenuItem});
            this.帮助ToolStripMenuItem.Name = "帮助ToolStripMenuItem";
            this.帮助ToolStripMenuItem.Size = new System.Drawing.Size(44, 21);
            this.帮助ToolStripMenuItem.Text = "帮助";
            // 
            // 使用说明ToolStripMenuItem
            // 
            this.使用说明ToolStripMenuItem.Name = "使用说明ToolStripMenuItem";
            this.使用说明ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.使用说明ToolStripMenuItem.Text = "使用说明";
            this.使用说明ToolStripMenuItem.Click += new System.EventHandler(this.使用说明ToolStripMenuItem_Click);
            // 
            // 注册ToolStripMenuItem
            // 
            this.注册ToolStripMenuItem.Name = "注册ToolStripMenuItem";
            this.注册ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.注册ToolStripMenuItem.Text = "注册";
            this.注册ToolStripMenuItem.Click += new System.EventHandler(this.注册ToolStripMenuItem_Click);
            // 
            // 关于ToolStripMenuItem
            // 
            this.关于ToolStripMenuItem.Name = "关于ToolStripMenuItem";
            this.关于ToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.关于ToolStripMenuItem.Text = "关于";
            this.关于ToolStripMenuItem.Click += new System.EventHandler(this.关于ToolStripMenuItem_Click);
            // 
            // tB_OperateTypeTableAdapter
            // 
            this.tB_OperateTypeTableAdapter.ClearBeforeFill = true;
            // 
            // tB_TransTypeTableAdapter
            // 
            this.tB_TransTypeTableAdapter.ClearBeforeFill = true;
            // 
            // tB_CardTypeTableAdapter
            // 
            this.tB_CardTypeTableAdapter.ClearBeforeFill = true;
            // 
            // tableAdapterManager
            // 
            this.tableAdapterManager.BackupDataSetBeforeUpdate = false;
            this.tableAdapterManager.TB_CardTypeTableAdapter = this.tB_CardTypeTableAdapter;
            this.tableAdapterManager.TB_OperateTypeTableAdapter = this.tB_OperateTypeTableAdapter;
            this.tableAdapterManager.TB_TransTypeTableAdapter = this.tB_TransTypeTableAdapter;
            this.tableAdapterManager.UpdateOrder = WinDllCsharpDemo.DBdemoDataSetTableAdapters.TableAdapterManager.UpdateOrderOption.InsertUpdateDelete;
            // 
            // tabPage5
            // 
            this.tabPage5.Controls.Add(this.label_Net_choice);
            this.tabPage5.Controls.Add(this.panel1);
            this.tabPage5.Controls.Add(this.label_PacketType_Chioce);
            this.tabPage5.Controls.Add(this.label_GLQ_Choice);
            this.tabPage5.Controls.Add(this.button_PacketInClear);
            this.tabPage5.Controls.Add(this.label_PacketIn);
            this.tabPage5.Controls.Add(this.panel_GLQ_BorT);
            this.tabPage5.Controls.Add(this.panel_DorP);
            this.tabPage5.Controls.Add(this.button_TabPage5_OK);
            this.tabPage5.Controls.Add(this.textBox_PacketIn);
            this.tabPage5.Location = new System.Drawing.Point(4, 22);
            this.tabPage5.Name = "tabPage5";
            this.tabPage5.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage5.Size = new System.Drawing.Size(600, 376);
            this.tabPage5.TabIndex = 4;
            this.tabPage5.Text = "报文分析";
            this.tabPage5.UseVisualStyleBackColor = true;
            // 
            // label_Net_choice
            // 
            this.label_Net_choice.AutoSize = true;
            this.label_Net_choice.ForeColor = System.Drawing.Color.Red;
            this.label_Net_choice.Location = new System.Drawing.Point(312, 17);
            this.label_Net_choice.Name = "label_Net_choice";
            this.label_Net_choice.Size = new System.Drawing.Size(197, 12);
            this.label_Net_choice.TabIndex = 15;
            this.label_Net_choice.Text = "请选择报文的通讯方式（二选一）：";
            // 
            // panel1
            // 
            this.panel1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.panel1.BackColor = System.Drawing.Color.LightGray;
            this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panel1.Controls.Add(this.radioButton_Net);
            this.panel1.Controls.Add(this.radioButton_RS232);
            this.panel1.Location = new System.Drawing.Point(313, 32);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(277, 30);
            this.panel1.TabIndex = 14;
            // 
            // radioButton_Net
            // 
            this.radioButton_Net.AutoSize = true;
            this.radioButton_Net.Checked = true;
            this.radioButton_Net.Location = new System.Drawing.Point(3, 7);
            this.radioButton_Net.Name = "radioButton_Net";
            this.radioButton_Net.Size = new System.Drawing.Size(83, 16);
            this.radioButton_Net.TabIndex = 3;
            this.radioButton_Net.TabStop = true;
            this.radioButton_Net.Text = "一体化网络";
            this.radioButton_Net.UseVisualStyleBackColor = true;
            // 
            // radioButton_RS232
            // 
            this.radioButton_RS232.AutoSize = true;
            this.radioButton_RS232.Location = new System.Drawing.Point(155, 7);
            this.radioButton_RS232.Name = "radioButton_RS232";
            this.radioButton_RS232.Size = new System.Drawing.Size(83, 16);
            this.radioButton_RS232.TabIndex = 4;
            this.radioButton_RS232.TabStop = true;
            this.radioButton_RS232.Text = "一体化串口";
            this.radioButton_RS232.UseVisualStyleBackColor = true;
            // 
            // label_PacketType_Chioce
            // 
            this.label_PacketType_Chioce.AutoSize = true;
            this.label_PacketType_Chioce.ForeColor = System.Drawing.Color.Red;
            this.label_PacketType_Chioce.Location = new System.Drawing.Point(312, 177);
            this.label_PacketType_Chioce.Name = "label_PacketType_Chioce";
            this.label_PacketType_Chioce.Size = new System.Drawing.Size(197, 12);
            this.label_PacketType_Chioce.TabIndex = 13;
            this.label_PacketType_Chioce.Text = "请选择报文所属数据流（四选一）：";
            // 
            // label_GLQ_Choice
            // 
            this.label_GLQ_Choice.AutoSize = true;
            this.label_GLQ_Choice.ForeColor = System.Drawing.Color.Red;
            this.label_GLQ_Choice.Location = new System.Drawing.Point(312, 94);
            this.label_GLQ_Choice.Name = "label_GLQ_Choice";
            this.label_GLQ_Choice.Size = new System.Drawing.Size(197, 12);
            this.label_GLQ_Choice.TabIndex = 12;
            this.label_GLQ_Choice.Text = "请选择报文所属管理器（二选一）：";
            // 
            // button_PacketInClear
            // 
            this.button_PacketInClear.Location = new System.Drawing.Point(338, 344);
            this.button_PacketInClear.Name = "button_PacketInClear";
            this.button_PacketInClear.Size = new System.Drawing.Size(75, 23);
            this.button_PacketInClear.TabIndex = 11;
            this.button_PacketInClear.Text = "清空报文";
            this.button_PacketInClear.UseVisualStyleBackColor = true;
            this.button_PacketInClear.Click += new System.EventHandler(this.button_PacketInClear_Click);
            // 
            // label_PacketIn
            // 
            this.label_PacketIn.AutoSize = true;
            this.label_PacketIn.ForeColor = System.Drawing.Color.Red;
            this.label_PacketIn.Location = new System.Drawing.Point(8, 17);
            this.label_PacketIn.Name = "label_PacketIn";
            this.label_PacketIn.Size = new System.Drawing.Size(107, 12);
            this.label_PacketIn.TabIndex = 10;
            this.label_PacketIn.Text = "请输入需分析报文:";
            // 
            // panel_GLQ_BorT
            // 
            this.panel_GLQ_BorT.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.panel_GLQ_BorT.BackColor = System.Drawing.Color.LightGray;
            this.panel_GLQ_BorT.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panel_GLQ_BorT.Controls.Add(this.radioButton_GLQB);
            this.panel_GLQ_BorT.Controls.Add(this.radioButton_GLQT);
            this.panel_GLQ_BorT.Location = new System.Drawing.Point(313, 109);
            this.panel_GLQ_BorT.Name = "panel_GLQ_BorT";
            this.panel_GLQ_BorT.Size = new System.Drawing.Size(277, 30);
            this.panel_GLQ_BorT.TabIndex = 9;
            // 
            // radioButton_GLQB
            // 
            this.radioButton_GLQB.AutoSize = true;
            this.radioButton_GLQB.Checked = true;
            this.radioButton_GLQB.Location = new System.Drawing.Point(3, 7);
            this.radioButton_GLQB.Name = "radioButton_GLQB";
            this.radioButton_GLQB.Size = new System.Drawing.Size(119, 16);
            this.radioButton_GLQB.TabIndex = 3;
            this.radioButton_GLQB.TabStop = true;
            this.radioButton_GLQB.Text = "管理器标准版系列";
            this.radioButton_GLQB.UseVisualStyleBackColor = true;
            // 
            // radioButton_GLQT
            // 
            this.radioButton_GLQT.AutoSize = true;
            this.radioButton_GLQT.Location = new System.Drawing.Point(155, 7);
            this.radioButton_GLQT.Name = "radioButton_GLQT";
            this.radioButton_GLQT.Size = new System.Drawing.Size(107, 16);
            this.radioButton_GLQT.TabIndex = 4;
            this.radioButton_GLQT.TabStop = true;
            this.radioButton_GLQT.Text = "应用管理器系列";
            this.radioButton_GLQT.UseVisualStyleBackColor = true;
            // 
            // panel_DorP
            // 
            this.panel_DorP.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.panel_DorP.BackColor = System.Drawing.Color.LightGray;
            this.panel_DorP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panel_DorP.Controls.Add(this.radioButton_PosToDll);
            this.panel_DorP.Controls.Add(this.radioButton_DllToPos);
            this.panel_DorP.Controls.Add(this.radioButton_CashToDll);
            this.panel_DorP.Controls.Add(this.radioButton_DllToCash);
            this.panel_DorP.Location = new System.Drawing.Point(313, 192);
            this.panel_DorP.Name = "panel_DorP";
            this.panel_DorP.Size = new System.Drawing.Size(277, 60);
            this.panel_DorP.TabIndex = 8;
            // 
            // radioButton_PosToDll
            // 
            this.radioButton_PosToDll.AutoSize = true;
            this.radioButton_PosToDll.Location = new System.Drawing.Point(3, 37);
            this.radioButton_PosToDll.Name = "radioButton_PosToDll";
            this.radioButton_PosToDll.Size = new System.Drawing.Size(125, 16);
            this.radioButton_PosToDll.TabIndex = 8;
            this.radioButton_PosToDll.TabStop = true;
            this.radioButton_PosToDll.Text = "POS 机 --> 动态库";
            this.radioButton_PosToDll.UseVisualStyleBackColor = true;
            // 
            // radioButton_DllToPos
            // 
            this.radioButton_DllToPos.AutoSize = true;
            this.radioButton_DllToPos.Location = new System.Drawing.Point(145, 3);
            this.radioButton_DllToPos.Name = "radioButton_DllToPos";
            this.radioButton_DllToPos.Size = new System.Drawing.Size(125, 16);
            this.radioButton_DllToPos.TabIndex = 7;
            this.radioButton_DllToPos.TabStop = true;
            this.radioButton_DllToPos.Text = "动态库 --> POS 机";
            this.radioButton_DllToPos.UseVisualStyleBackColor = true;
            // 
            // radioButton_CashToDll
            // 
            this.radioButton_CashToDll.AutoSize = true;
            this.radioButton_CashToDll.Checked = true;
            this.radioButton_CashToDll.Location = new System.Drawing.Point(3, 3);
            this.radioButton_CashToDll.Name = "radioButton_CashToDll";
            this.radioButton_CashToDll.Size = new System.Drawing.Size(125, 16);
            this.radioButton_CashToDll.TabIndex = 5;
            this.radioButton_CashToDll.TabStop = true;
            this.radioButton_CashToDll.Tag = "";
            this.radioButton_CashToDll.Text = "收银机 --> 动态库";
            this.radioButton_CashToDll.UseVisualStyleBackColor = true;
            // 
            // radioButton_DllToCash
            // 
            this.radioButton_DllToCash.AutoSize = true;
            this.radioButton_DllToCash.Location = new System.Drawing.Point(145, 37);
            this.radioButton_DllToCash.Name = "radioButton_DllToCash";
            this.radioButton_DllToCash.Size = new System.Drawing.Size(125, 16);
            this.radioButton_DllToCash.TabIndex = 6;
            this.radioButton_DllToCash.TabStop = true;
            this.radioButton_DllToCash.Text = "动态库 --> 收银机";
            this.radioButton_DllToCash.UseVisualStyleBackColor = true;
            // 
            // button_TabPage5_OK
            // 
            this.button_TabPage5_OK.Location = new System.Drawing.Point(466, 344);
            this.button_TabPage5_OK.Name = "button_TabPage5_OK";
            this.button_TabPage5_OK.Size = new System.Drawing.Size(75, 23);
            this.button_TabPage5_OK.TabIndex = 7;
            this.button_TabPage5_OK.Text = "确认";
            this.button_TabPage5_OK.UseVisualStyleBackColor = true;
            this.button_TabPage5_OK.Click += new System.EventHandler(this.button_TabPage5_OK_Click);
            // 
            // textBox_PacketIn
            // 
            this.textBox_PacketIn.Location = new System.Drawing.Point(10, 32);
            this.textBox_PacketIn.Multiline = true;
            this.textBox_PacketIn.Name = "textBox_PacketIn";
            this.textBox_PacketIn.Size = new System.Drawing.Size(281, 293);
            this.textBox_PacketIn.TabIndex = 0;
            // 
            // tabPage4
            // 
            this.tabPage4.Controls.Add(this.linkLabel_Temp);
            this.tabPage4.Controls.Add(this.label_Temp);
            this.tabPage4.Controls.Add(this.label15_TP4);
            this.tabPage4.Controls.Add(this.label12_TP4);
            this.tabPage4.Controls.Add(this.label13_TP4);
            this.tabPage4.Controls.Add(this.comboBox_TP4_CardTypeCode);
            this.tabPage4.Controls.Add(this.comboBox_TP4_CardType);
            this.tabPage4.Controls.Add(this.comboBox_TP4_IP);
            this.tabPage4.Controls.Add(this.comboBox_TP4_Port);
            this.tabPage4.Controls.Add(this.label11_TP4);
            this.tabPage4.Controls.Add(this.label10_TP4);
            this.tabPage4.Controls.Add(this.label9_TP4);
            this.tabPage4.Controls.Add(this.button_TP4_MatCurSet);
            this.tabPage4.Controls.Add(this.button_TP4_GetCurSet);
            this.tabPage4.Controls.Add(this.panel7_TP4);
            this.tabPage4.Controls.Add(this.panel6_TP4);
            this.tabPage4.Controls.Add(this.panel5_TP4);
            this.tabPage4.Controls.Add(this.panel4_TP4);
            this.tabPage4.Controls.Add(this.panel3_TP4);
            this.tabPage4.Controls.Add(this.panel2_TP4);
            this.tabPage4.Controls.Add(this.panel1_TP4);
            this.tabPage4.Controls.Add(this.label7_TP4);
            this.tabPage4.Controls.Add(this.label6_TP4);
            this.tabPage4.Controls.Add(this.label5_TP4);
            this.tabPage4.Controls.Add(this.label4_TP4);
            this.tabPage4.Controls.Add(this.label3_TP4);
            this.tabPage4.Controls.Add(this.label2_TP4);
            this.tabPage4.Controls.Add(this.label1_TP4);
            this.tabPage4.Controls.Add(this.comboBox_TP4_COM);
            this.tabPage4.Controls.Add(this.label8_TP4);
            this.tabPage4.Controls.Add(this.button_TB4_SubNewSet);
            this.tabPage4.Location = new System.Drawing.Point(4, 22);
            this.tabPage4.Name = "tabPage4";
            this.tabPage4.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage4.Size = new System.Drawing.Size(600, 376);
            this.tabPage4.TabIndex = 3;
            this.tabPage4.Text = "交易设置";
            this.tabPage4.UseVisualStyleBackColor = true;
            // 
            // linkLabel_Temp
            // 
            this.linkLabel_Temp.AutoSize = true;
            this.linkLabel_Temp.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.linkLabel_Temp.Location = new System.Drawing.Point(391, 201);
            this.linkLabel_Temp.Name = "linkLabel_Temp";
            this.linkLabel_Temp.Size = new System.Drawing.Size(63, 14);
            this.linkLabel_Temp.TabIndex = 35;
            this.linkLabel_Temp.TabStop = true;
            this.linkLabel_Temp.Text = "我要注册";
            this.linkLabel_Temp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel_Temp_LinkClicked);
            // 
            // label_Temp
            // 
            this.label_Temp.BackColor = System.Drawing.Color.Black;
            this.label_Temp.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label_Temp.ForeColor = System.Drawing.Color.RoyalBlue;
            this.label_Temp.Location = new System.Drawing.Point(319, 119);
            this.label_Temp.Name = "label_Temp";
            this.label_Temp.Size = new System.Drawing.Size(200, 68);
            this.label_Temp.TabIndex = 34;
            this.label_Temp.Text = "  由于您是非注册用户，故只能修改已存在的主机IP与端口号，不能新增！如需使用更多功能，请尽快注册!";
            // 
            // label15_TP4
            // 
            this.label15_TP4.AutoSize = true;
            this.label15_TP4.Location = new System.Drawing.Point(6, 61);
            this.label15_TP4.Name = "label15_TP4";
            this.label15_TP4.Size = new System.Drawing.Size(101, 12);
            this.label15_TP4.TabIndex = 33;
            this.label15_TP4.Text = "主机IP与端口号：";
            // 
            // label12_TP4
            // 
            this.label12_TP4.AutoSize = true;
            this.label12_TP4.ForeColor = System.Drawing.Color.Red;
            this.label12_TP4.Location = new System.Drawing.Point(343, 43);
            this.label12_TP4.Name = "label12_TP4";
            this.label12_TP4.Size = new System.Drawing.Size(29, 12);
            this.label12_TP4.TabIndex = 31;
            this.label12_TP4.Text = "代码";
            // 
            // label13_TP4
            // 
            this.label13_TP4.AutoSize = true;
            this.label13_TP4.ForeColor = System.Drawing.Color.Red;
            this.label13_TP4.Location = new System.Drawing.Point(434, 43);
            this.label13_TP4.Name = "label13_TP4";
            this.label13_TP4.Size = new System.Drawing.Size(41, 12);
            this.label13_TP4.TabIndex = 30;
            this.label13_TP4.Text = "卡类型";
            // 
            // comboBox_TP4_CardTypeCode
            // 
            this.comboBox_TP4_CardTypeCode.DataSource = this.tBCardTypeBindingSource;
            this.comboBox_TP4_CardTypeCode.DisplayMember = "CardTypeCode";
            this.comboBox_TP4_CardTypeCode.ForeColor = System.Drawing.Color.Red;
            this.comboBox_TP4_CardTypeCode.FormattingEnabled = true;
            this.comboBox_TP4_CardTypeCode.Location = new System.Drawing.Point(345, 58);
            this.comboBox_TP4_CardTypeCode.Name = "comboBox_TP4_CardTypeCode";
            this.comboBox_TP4_CardTypeCode.Size = new System.Drawing.Size(43, 20);
            this.comboBox_TP4_CardTypeCode.TabIndex = 29;
            this.comboBox_TP4_CardTypeCode.SelectedIndexChanged += new System.EventHandler(this.comboBox_TP4_CardTypeCode_SelectedIndexChanged);
            // 
            // comboBox_TP4_CardType
            // 
            this.comboBox_TP4_CardType.DataSource = this.tBCardTypeBindingSource;
            this.comboBox_TP4_CardType.DisplayMember = "CardType";
            this.comboBox_TP4_CardType.ForeColor = System.Drawing.Color.Red;
            this.comboBox_TP4_CardType.FormattingEnabled = true;
            this.comboBox_TP4_CardType.Location = new System.Drawing.Point(394, 58);
            this.comboBox_TP4_CardType.Name = "comboBox_TP4_CardType";
            this.comboBox_TP4_CardType.Size = new System.Drawing.Size(125, 20);
            this.comboBox_TP4_CardType.TabIndex = 28;
            // 
            // comboBox_TP4_IP
            // 
            this.comboBox_TP4_IP.ForeColor = System.Drawing.Color.Red;
            this.comboBox_TP4_IP.FormattingEnabled = true;
            this.comboBox_TP4_IP.Location = new System.Drawing.Point(122, 58);
            this.comboBox_TP4_IP.Name = "comboBox_TP4_IP";
            this.comboBox_TP4_IP.Size = new System.Drawing.Size(135, 20);
            this.comboBox_TP4_IP.TabIndex = 27;
            this.comboBox_TP4_IP.SelectedIndexChanged += new System.EventHandler(this.comboBox_TP4_IP_SelectedIndexChanged);
            // 
            // comboBox_TP4_Port
            // 
            this.comboBox_TP4_Port.ForeColor = System.Drawing.Color.Red;
            this.comboBox_TP4_Port.FormattingEnabled = true;
            this.comboBox_TP4_Port.Location = new System.Drawing.Point(263, 58);
            this.comboBox_TP4_Port.Name = "comboBox_TP4_Port";
            this.comboBox_TP4_Port.Size = new System.Drawing.Size(76, 20);
            this.comboBox_TP4_Port.TabIndex = 26;
            this.comboBox_TP4_Port.SelectedIndexChanged += new System.EventHandler(this.comboBox_TP4_Port_SelectedIndexChanged);
            // 
            // label11_TP4
            // 
            this.label11_TP4.AutoSize = true;
            this.label11_TP4.ForeColor = System.Drawing.Color.Red;
            this.label11_TP4.Location = new System.Drawing.Point(276, 43);
            this.label11_TP4.Name = "label11_TP4";
            this.label11_TP4.Size = new System.Drawing.Size(41, 12);
            this.label11_TP4.TabIndex = 23;
            this.label11_TP4.Text = "端口号";
            // 
            // label10_TP4
            // 
            this.label10_TP4.AutoSize = true;
            this.label10_TP4.ForeColor = System.Drawing.Color.Red;
            this.label10_TP4.Location = new System.Drawing.Point(173, 43);
            this.label10_TP4.Name = "label10_TP4";
            this.label10_TP4.Size = new System.Drawing.Size(41, 12);
            this.label10_TP4.TabIndex = 22;
            this.label10_TP4.Text = "主机IP";
            // 
            // label9_TP4
            // 
            this.label9_TP4.BackColor = System.Drawing.Color.Transparent;
            this.label9_TP4.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.label9_TP4.ForeColor = System.Drawing.Color.Red;
            this.label9_TP4.Location = new System.Drawing.Point(6, 3);
            this.label9_TP4.Name = "label9_TP4";
            this.label9_TP4.Size = new System.Drawing.Size(588, 29);
            this.label9_TP4.TabIndex = 19;
            this.label9_TP4.Text = "只有当POS机设置为“一体化串口”时，才能设置“主机IP”与“端口号”，并且“主机IP”与“端口号”前必须有卡类型代码（如：01=）";
            this.label9_TP4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // button_TP4_MatCurSet
            // 
            this.button_TP4_MatCurSet.Location = new System.Drawing.Point(219, 331);
            this.button_TP4_MatCurSet.Name = "button_TP4_MatCurSet";
            this.button_TP4_MatCurSet.Size = new System.Drawing.Size(100, 23);
            this.button_TP4_MatCurSet.TabIndex = 18;
            this.button_TP4_MatCurSet.Text = "保持当前设置";
            this.button_TP4_MatCurSet.UseVisualStyleBackColor = true;
            this.button_TP4_MatCurSet.Click += new System.EventHandler(this.button_TP4_MatCurSet_Click);
            // 
            // button_TP4_GetCurSet
            // 
            this.button_TP4_GetCurSet.Location = new System.Drawing.Point(7, 331);
            this.button_TP4_GetCurSet.Name = "button_TP4_GetCurSet";
            this.button_TP4_GetCurSet.Size = new System.Drawing.Size(100, 23);
            this.button_TP4_GetCurSet.TabIndex = 17;
            this.button_TP4_GetCurSet.Text = "获取当前设置";
            this.button_TP4_GetCurSet.UseVisualStyleBackColor = true;
            this.button_TP4_GetCurSet.Click += new System.EventHandler(this.button_TB4_GetCurSet_Click);
            // 
            // panel7_TP4
            // 
            this.panel7_TP4.Controls.Add(this.radioButton2_TP4_TranLog);
            this.panel7_TP4.Controls.Add(this.radioButton1_TP4_TranLog);
            this.panel7_TP4.Location = new System.Drawing.Point(122, 277);
            this.panel7_TP4.Name = "panel7_TP4";
            this.panel7_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel7_TP4.TabIndex = 14;
            // 
            // radioButton2_TP4_TranLog
            // 
            this.radioButton2_TP4_TranLog.AutoSize = true;
            this.radioButton2_TP4_TranLog.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_TranLog.Name = "radioButton2_TP4_TranLog";
            this.radioButton2_TP4_TranLog.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_TranLog.TabIndex = 2;
            this.radioButton2_TP4_TranLog.TabStop = true;
            this.radioButton2_TP4_TranLog.Text = "不使用";
            this.radioButton2_TP4_TranLog.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_TranLog
            // 
            this.radioButton1_TP4_TranLog.AutoSize = true;
            this.radioButton1_TP4_TranLog.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_TranLog.Name = "radioButton1_TP4_TranLog";
            this.radioButton1_TP4_TranLog.Size = new System.Drawing.Size(47, 16);
            this.radioButton1_TP4_TranLog.TabIndex = 1;
            this.radioButton1_TP4_TranLog.TabStop = true;
            this.radioButton1_TP4_TranLog.Text = "使用";
            this.radioButton1_TP4_TranLog.UseVisualStyleBackColor = true;
            // 
            // panel6_TP4
            // 
            this.panel6_TP4.Controls.Add(this.radioButton2_TP4_HexLog);
            this.panel6_TP4.Controls.Add(this.radioButton1_TP4_HexLog);
            this.panel6_TP4.Location = new System.Drawing.Point(122, 249);
            this.panel6_TP4.Name = "panel6_TP4";
            this.panel6_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel6_TP4.TabIndex = 16;
            // 
            // radioButton2_TP4_HexLog
            // 
            this.radioButton2_TP4_HexLog.AutoSize = true;
            this.radioButton2_TP4_HexLog.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_HexLog.Name = "radioButton2_TP4_HexLog";
            this.radioButton2_TP4_HexLog.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_HexLog.TabIndex = 2;
            this.radioButton2_TP4_HexLog.TabStop = true;
            this.radioButton2_TP4_HexLog.Text = "不使用";
            this.radioButton2_TP4_HexLog.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_HexLog
            // 
            this.radioButton1_TP4_HexLog.AutoSize = true;
            this.radioButton1_TP4_HexLog.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_HexLog.Name = "radioButton1_TP4_HexLog";
            this.radioButton1_TP4_HexLog.Size = new System.Drawing.Size(47, 16);
            this.radioButton1_TP4_HexLog.TabIndex = 1;
            this.radioButton1_TP4_HexLog.TabStop = true;
            this.radioButton1_TP4_HexLog.Text = "使用";
            this.radioButton1_TP4_HexLog.UseVisualStyleBackColor = true;
            // 
            // panel5_TP4
            // 
            this.panel5_TP4.Controls.Add(this.radioButton2_TP4_Scanf);
            this.panel5_TP4.Controls.Add(this.radioButton1_TP4_Scanf);
            this.panel5_TP4.Location = new System.Drawing.Point(122, 221);
            this.panel5_TP4.Name = "panel5_TP4";
            this.panel5_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel5_TP4.TabIndex = 13;
            // 
            // radioButton2_TP4_Scanf
            // 
            this.radioButton2_TP4_Scanf.AutoSize = true;
            this.radioButton2_TP4_Scanf.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_Scanf.Name = "radioButton2_TP4_Scanf";
            this.radioButton2_TP4_Scanf.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_Scanf.TabIndex = 2;
            this.radioButton2_TP4_Scanf.TabStop = true;
            this.radioButton2_TP4_Scanf.Text = "不使用";
            this.radioButton2_TP4_Scanf.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_Scanf
            // 
            this.radioButton1_TP4_Scanf.AutoSize = true;
            this.radioButton1_TP4_Scanf.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_Scanf.Name = "radioButton1_TP4_Scanf";
            this.radioButton1_TP4_Scanf.Size = new System.Drawing.Size(47, 16);
            this.radioButton1_TP4_Scanf.TabIndex = 1;
            this.radioButton1_TP4_Scanf.TabStop = true;
            this.radioButton1_TP4_Scanf.Text = "使用";
            this.radioButton1_TP4_Scanf.UseVisualStyleBackColor = true;
            // 
            // panel4_TP4
            // 
            this.panel4_TP4.Controls.Add(this.radioButton2_TP4_COMDEF_Card);
            this.panel4_TP4.Controls.Add(this.radioButton1_TP4_COMDEF_Card);
            this.panel4_TP4.Location = new System.Drawing.Point(122, 193);
            this.panel4_TP4.Name = "panel4_TP4";
            this.panel4_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel4_TP4.TabIndex = 15;
            // 
            // radioButton2_TP4_COMDEF_Card
            // 
            this.radioButton2_TP4_COMDEF_Card.AutoSize = true;
            this.radioButton2_TP4_COMDEF_Card.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_COMDEF_Card.Name = "radioButton2_TP4_COMDEF_Card";
            this.radioButton2_TP4_COMDEF_Card.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_COMDEF_Card.TabIndex = 2;
            this.radioButton2_TP4_COMDEF_Card.TabStop = true;
            this.radioButton2_TP4_COMDEF_Card.Text = "不使用";
            this.radioButton2_TP4_COMDEF_Card.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_COMDEF_Card
            // 
            this.radioButton1_TP4_COMDEF_Card.AutoSize = true;
            this.radioButton1_TP4_COMDEF_Card.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_COMDEF_Card.Name = "radioButton1_TP4_COMDEF_Card";
            this.radioButton1_TP4_COMDEF_Card.Size = new System.Drawing.Size(47, 16);
            this.radioButton1_TP4_COMDEF_Card.TabIndex = 1;
            this.radioButton1_TP4_COMDEF_Card.TabStop = true;
            this.radioButton1_TP4_COMDEF_Card.Text = "使用";
            this.radioButton1_TP4_COMDEF_Card.UseVisualStyleBackColor = true;
            // 
            // panel3_TP4
            // 
            this.panel3_TP4.Controls.Add(this.radioButton2_TP4_COMDEF);
            this.panel3_TP4.Controls.Add(this.radioButton1_TP4_COMDEF);
            this.panel3_TP4.Location = new System.Drawing.Point(122, 165);
            this.panel3_TP4.Name = "panel3_TP4";
            this.panel3_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel3_TP4.TabIndex = 14;
            // 
            // radioButton2_TP4_COMDEF
            // 
            this.radioButton2_TP4_COMDEF.AutoSize = true;
            this.radioButton2_TP4_COMDEF.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_COMDEF.Name = "radioButton2_TP4_COMDEF";
            this.radioButton2_TP4_COMDEF.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_COMDEF.TabIndex = 1;
            this.radioButton2_TP4_COMDEF.TabStop = true;
            this.radioButton2_TP4_COMDEF.Text = "不使用";
            this.radioButton2_TP4_COMDEF.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_COMDEF
            // 
            this.radioButton1_TP4_COMDEF.AutoSize = true;
            this.radioButton1_TP4_COMDEF.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_COMDEF.Name = "radioButton1_TP4_COMDEF";
            this.radioButton1_TP4_COMDEF.Size = new System.Drawing.Size(47, 16);
            this.radioButton1_TP4_COMDEF.TabIndex = 0;
            this.radioButton1_TP4_COMDEF.TabStop = true;
            this.radioButton1_TP4_COMDEF.Text = "使用";
            this.radioButton1_TP4_COMDEF.UseVisualStyleBackColor = true;
            // 
            // panel2_TP4
            // 
            this.panel2_TP4.Controls.Add(this.radioButton1_TP4_Card);
            this.panel2_TP4.Controls.Add(this.radioButton2_TP4_Card);
            this.panel2_TP4.Location = new System.Drawing.Point(122, 137);
            this.panel2_TP4.Name = "panel2_TP4";
            this.panel2_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel2_TP4.TabIndex = 13;
            // 
            // radioButton1_TP4_Card
            // 
            this.radioButton1_TP4_Card.AutoSize = true;
            this.radioButton1_TP4_Card.Location = new System.Drawing.Point(4, 3);
            this.radioButton1_TP4_Card.Name = "radioButton1_TP4_Card";
            this.radioButton1_TP4_Card.Size = new System.Drawing.Size(53, 16);
            this.radioButton1_TP4_Card.TabIndex = 1;
            this.radioButton1_TP4_Card.TabStop = true;
            this.radioButton1_TP4_Card.Text = "POS机";
            this.radioButton1_TP4_Card.UseVisualStyleBackColor = true;
            // 
            // radioButton2_TP4_Card
            // 
            this.radioButton2_TP4_Card.AutoSize = true;
            this.radioButton2_TP4_Card.Location = new System.Drawing.Point(69, 3);
            this.radioButton2_TP4_Card.Name = "radioButton2_TP4_Card";
            this.radioButton2_TP4_Card.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_Card.TabIndex = 0;
            this.radioButton2_TP4_Card.TabStop = true;
            this.radioButton2_TP4_Card.Text = "收银机";
            this.radioButton2_TP4_Card.UseVisualStyleBackColor = true;
            // 
            // panel1_TP4
            // 
            this.panel1_TP4.Controls.Add(this.radioButton2_TP4_GLQ);
            this.panel1_TP4.Controls.Add(this.radioButton1_TP4_GLQ);
            this.panel1_TP4.Location = new System.Drawing.Point(122, 109);
            this.panel1_TP4.Name = "panel1_TP4";
            this.panel1_TP4.Size = new System.Drawing.Size(136, 22);
            this.panel1_TP4.TabIndex = 12;
            // 
            // radioButton2_TP4_GLQ
            // 
            this.radioButton2_TP4_GLQ.AutoSize = true;
            this.radioButton2_TP4_GLQ.Location = new System.Drawing.Point(69, 4);
            this.radioButton2_TP4_GLQ.Name = "radioButton2_TP4_GLQ";
            this.radioButton2_TP4_GLQ.Size = new System.Drawing.Size(59, 16);
            this.radioButton2_TP4_GLQ.TabIndex = 1;
            this.radioButton2_TP4_GLQ.TabStop = true;
            this.radioButton2_TP4_GLQ.Text = "特殊版";
            this.radioButton2_TP4_GLQ.UseVisualStyleBackColor = true;
            // 
            // radioButton1_TP4_GLQ
            // 
            this.radioButton1_TP4_GLQ.AutoSize = true;
            this.radioButton1_TP4_GLQ.Location = new System.Drawing.Point(4, 4);
            this.radioButton1_TP4_GLQ.Name = "radioButton1_TP4_GLQ";
            this.radioButton1_TP4_GLQ.Size = new System.Drawing.Size(59, 16);
            this.radioButton1_TP4_GLQ.TabIndex = 0;
            this.radioButton1_TP4_GLQ.TabStop = true;
            this.radioButton1_TP4_GLQ.Text = "标准版";
            this.radioButton1_TP4_GLQ.UseVisualStyleBackColor = true;
            // 
            // label7_TP4
            // 
            this.label7_TP4.AutoSize = true;
            this.label7_TP4.Location = new System.Drawing.Point(6, 282);
            this.label7_TP4.Name = "label7_TP4";
            this.label7_TP4.Size = new System.Drawing.Size(77, 12);
            this.label7_TP4.TabIndex = 11;
            this.label7_TP4.Text = "使用交易日志";
            // 
            // label6_TP4
            // 
            this.label6_TP4.AutoSize = true;
            this.label6_TP4.Location = new System.Drawing.Point(6, 254);
            this.label6_TP4.Name = "label6_TP4";
            this.label6_TP4.Size = new System.Drawing.Size(83, 12);
            this.label6_TP4.TabIndex = 10;
            this.label6_TP4.Text = "使用HEX日志：";
            // 
            // label5_TP4
            // 
            this.label5_TP4.AutoSize = true;
            this.label5_TP4.Location = new System.Drawing.Point(6, 226);
            this.label5_TP4.Name = "label5_TP4";
            this.label5_TP4.Size = new System.Drawing.Size(77, 12);
            this.label5_TP4.TabIndex = 9;
            this.label5_TP4.Text = "使用扫描枪：";
            // 
            // label4_TP4
            // 
            this.label4_TP4.AutoSize = true;
            this.label4_TP4.Location = new System.Drawing.Point(6, 198);
            this.label4_TP4.Name = "label4_TP4";
            this.label4_TP4.Size = new System.Drawing.Size(113, 12);
            this.label4_TP4.TabIndex = 8;
            this.label4_TP4.Text = "卡类型读取COMDEF：";
            // 
            // label3_TP4
            // 
            this.label3_TP4.AutoSize = true;
            this.label3_TP4.Location = new System.Drawing.Point(6, 170);
            this.label3_TP4.Name = "label3_TP4";
            this.label3_TP4.Size = new System.Drawing.Size(77, 12);
            this.label3_TP4.TabIndex = 7;
            this.label3_TP4.Text = "使用COMDEF：";
            // 
            // label2_TP4
            // 
            this.label2_TP4.AutoSize = true;
            this.label2_TP4.Location = new System.Drawing.Point(6, 142);
            this.label2_TP4.Name = "label2_TP4";
            this.label2_TP4.Size = new System.Drawing.Size(101, 12);
            this.label2_TP4.TabIndex = 6;
            this.label2_TP4.Text = "卡类型判断方式：";
            // 
            // label1_TP4
            // 
            this.label1_TP4.AutoSize = true;
            this.label1_TP4.Location = new System.Drawing.Point(6, 115);
            this.label1_TP4.Name = "label1_TP4";
            this.label1_TP4.Size = new System.Drawing.Size(77, 12);
            this.label1_TP4.TabIndex = 5;
            this.label1_TP4.Text = "管理器版本：";
            // 
            // comboBox_TP4_COM
            // 
            this.comboBox_TP4_COM.FormattingEnabled = true;
            this.comboBox_TP4_COM.Items.AddRange(new object[] {
            "1",
            "2",
            "3",
            "4",
            "5",
            "6",
            "7",
            "8",
            "9"});
            this.comboBox_TP4_COM.Location = new System.Drawing.Point(122, 84);
            this.comboBox_TP4_COM.Name = "comboBox_TP4_COM";
            this.comboBox_TP4_COM.Size = new System.Drawing.Size(51, 20);
            this.comboBox_TP4_COM.TabIndex = 3;
            // 
            // label8_TP4
            // 
            this.label8_TP4.AutoSize = true;
            this.label8_TP4.Location = new System.Drawing.Point(6, 87);
            this.label8_TP4.Name = "label8_TP4";
            this.label8_TP4.Size = new System.Drawing.Size(95, 12);
            this.label8_TP4.TabIndex = 2;
            this.label8_TP4.Text = "使用哪个COM口：";
            // 
            // button_TB4_SubNewSet
            // 
            this.button_TB4_SubNewSet.Location = new System.Drawing.Point(113, 331);
            this.button_TB4_SubNewSet.Name = "button_TB4_SubNewSet";
            this.button_TB4_SubNewSet.Size = new System.Drawing.Size(100, 23);
            this.button_TB4_SubNewSet.TabIndex = 1;
            this.button_TB4_SubNewSet.Text = "提交新的设置";
            this.button_TB4_SubNewSet.UseVisualStyleBackColor = true;
            this.button_TB4_SubNewSet.Click += new System.EventHandler(this.button_TB4_SubNewSet_Click);
            // 
            // tabPage3
            // 
            this.tabPage3.Controls.Add(this.button_LogSave);
            this.tabPage3.Controls.Add(this.button_LogClear);
            this.tabPage3.Controls.Add(this.listBox_TransLog);
            this.tabPage3.Location = new System.Drawing.Point(4, 22);
            this.tabPage3.Name = "tabPage3";
            this.tabPage3.Size = new System.Drawing.Size(600, 376);
            this.tabPage3.TabIndex = 2;
            this.tabPage3.Text = "交易日志";
            this.tabPage3.UseVisualStyleBackColor = true;
            // 
            // button_LogSave
            // 
            this.button_LogSave.Location = new System.Drawing.Point(313, 353);
            this.button_LogSave.Name = "button_LogSave";
            this.button_LogSave.Size = new System.Drawing.Size(90, 23);
            this.button_LogSave.TabIndex = 22;
            this.button_LogSave.Text = "导出交易日志";
            this.button_LogSave.UseVisualStyleBackColor = true;
            this.button_LogSave.Click += new System.EventHandler(this.button_LogSave_Click);
            // 
            // button_LogClear
            // 
            this.button_LogClear.Location = new System.Drawing.Point(144, 353);
            this.button_LogClear.Name = "button_LogClear";
            this.button_LogClear.Size = new System.Drawing.Size(90, 23);
            this.button_LogClear.TabIndex = 21;
            this.button_LogClear.Text = "清空交易日志";
            this.button_LogClear.UseVisualStyleBackColor = true;
            this.button_LogClear.Click += new System.EventHandler(this.button_LogClear_Click);
            // 
            // listBox_TransLog
            // 
            this.listBox_TransLog.FormattingEnabled = true;
            this.listBox_TransLog.ItemHeight = 12;
            this.listBox_TransLog.Location = new System.Drawing.Point(3, 3);
            this.listBox_TransLog.Name = "listBox_TransLog";
            this.listBox_TransLog.ScrollAlwaysVisible = true;
            this.listBox_TransLog.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
            this.listBox_TransLog.Size = new System.Drawing.Size(594, 352);
            this.listBox_TransLog.TabIndex = 1;
            // 
            // tabPage2
            // 
            this.tabPage2.AutoScroll = true;
            this.tabPage2.Controls.Add(this.panel3);
            this.tabPage2.Controls.Add(this.label4);
            this.tabPage2.Controls.Add(this.label_TransTypeCode);
            this.tabPage2.Controls.Add(this.label_OperateTypeCode);
            this.tabPage2.Controls.Add(this.label_CardTypeCode);
            this.tabPage2.Controls.Add(this.label3);
            this.tabPage2.Controls.Add(this.button_OK);
            this.tabPage2.Controls.Add(this.checkBox_SelectAll);
            this.tabPage2.Controls.Add(this.checkBox_Reserved);
            this.tabPage2.Controls.Add(this.checkBox_VoidCashTraceNo);
            this.tabPage2.Controls.Add(this.checkBox_CashTraceNo);
            this.tabPage2.Controls.Add(this.checkBox_Amount);
            this.tabPage2.Controls.Add(this.checkBox_CasherNo);
            this.tabPage2.Controls.Add(this.checkBox_CashregNo);
            this.tabPage2.Controls.Add(this.checkBox_CardType);
            this.tabPage2.Controls.Add(this.checkBox_TransType);
            this.tabPage2.Controls.Add(this.checkBox_OperateType);
            this.tabPage2.Controls.Add(this.textBox_Reserved);
            this.tabPage2.Controls.Add(this.textBox_VoidCashTraceNo);
            this.tabPage2.Controls.Add(this.textBox_CashTraceNo);
            this.tabPage2.Controls.Add(this.textBox_Amount);
            this.tabPage2.Controls.Add(this.textBox_CasherNo);
            this.tabPage2.Controls.Add(this.textBox_CashregNo);
            this.tabPage2.Controls.Add(this.comboBox_CardType);
            this.tabPage2.Controls.Add(this.comboBox_TransType);
            this.tabPage2.Controls.Add(this.comboBox_OperateType);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(600, 376);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "详细交易";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // panel3
            // 
            this.panel3.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.panel3.Controls.Add(this.radioButton_TP2_ShowTransLog_0);
            this.panel3.Controls.Add(this.radioButton_TP2_ShowTransLog_1);
            this.panel3.Location = new System.Drawing.Point(429, 40);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(91, 22);
            this.panel3.TabIndex = 55;
            // 
            // radioButton_TP2_ShowTransLog_0
            // 
            this.radioButton_TP2_ShowTransLog_0.AutoSize = true;
            this.radioButton_TP2_ShowTransLog_0.Location = new System.Drawing.Point(53, 3);
            this.radioButton_TP2_ShowTransLog_0.Name = "radioButton_TP2_ShowTransLog_0";
            this.radioButton_TP2_ShowTransLog_0.Size = new System.Drawing.Size(35, 16);
            this.radioButton_TP2_ShowTransLog_0.TabIndex = 1;
            this.radioButton_TP2_ShowTransLog_0.TabStop = true;
            this.radioButton_TP2_ShowTransLog_0.Text = "否";
            this.radioButton_TP2_ShowTransLog_0.UseVisualStyleBackColor = true;
            // 
            // radioButton_TP2_ShowTransLog_1
            // 
            this.radioButton_TP2_ShowTransLog_1.AutoSize = true;
            this.radioButton_TP2_ShowTransLog_1.Checked = true;
            this.radioButton_TP2_ShowTransLog_1.Location = new System.Drawing.Point(3, 3);
            this.radioButton_TP2_ShowTransLog_1.Name = "radioButton_TP2_ShowTransLog_1";
            this.radioButton_TP2_ShowTransLog_1.Size = new System.Drawing.Size(35, 16);
            this.radioButton_TP2_ShowTransLog_1.TabIndex = 0;
            this.radioButton_TP2_ShowTransLog_1.TabStop = true;
            this.radioButton_TP2_ShowTransLog_1.Text = "是";
            this.radioButton_TP2_ShowTransLog_1.UseVisualStyleBackColor = true;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.ForeColor = System.Drawing.Color.Red;
            this.label4.Location = new System.Drawing.Point(375, 12);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(221, 12);
            this.label4.TabIndex = 54;
            this.label4.Text = "交易后是否自动切换到“交易日志”界面";
            // 
            // label_TransTypeCode
            // 
            this.label_TransTypeCode.BackColor = System.Drawing.Color.Silver;
            this.label_TransTypeCode.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.tBTransTypeBindingSource, "TransTypeCode", true));
            this.label_TransTypeCode.Location = new System.Drawing.Point(338, 44);
            this.label_TransTypeCode.Name = "label_TransTypeCode";
            this.label_TransTypeCode.Size = new System.Drawing.Size(32, 20);
            this.label_TransTypeCode.TabIndex = 53;
            this.label_TransTypeCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // label_OperateTypeCode
            // 
            this.label_OperateTypeCode.BackColor = System.Drawing.Color.Silver;
            this.label_OperateTypeCode.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.tBOperateTypeBindingSource, "OperateTypeCode", true));
            this.label_OperateTypeCode.Location = new System.Drawing.Point(338, 12);
            this.label_OperateTypeCode.Name = "label_OperateTypeCode";
            this.label_OperateTypeCode.Size = new System.Drawing.Size(32, 20);
            this.label_OperateTypeCode.TabIndex = 52;
            this.label_OperateTypeCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // label_CardTypeCode
            // 
            this.label_CardTypeCode.BackColor = System.Drawing.Color.Silver;
            this.label_CardTypeCode.DataBindings.Add(new System.Windows.Forms.Binding("Text", this.tBCardTypeBindingSource, "CardTypeCode", true));
            this.label_CardTypeCode.Location = new System.Drawing.Point(338, 76);
            this.label_CardTypeCode.Name = "label_CardTypeCode";
            this.label_CardTypeCode.Size = new System.Drawing.Size(32, 20);
            this.label_CardTypeCode.TabIndex = 51;
            this.label_CardTypeCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(338, 180);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(17, 12);
            this.label3.TabIndex = 50;
            this.label3.Text = "分";
            // 
            // button_OK
            // 
            this.button_OK.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.button_OK.Location = new System.Drawing.Point(429, 110);
            this.button_OK.Name = "button_OK";
            this.button_OK.Size = new System.Drawing.Size(91, 29);
            this.button_OK.TabIndex = 49;
            this.button_OK.Text = "提交（&Enter）";
            this.button_OK.UseVisualStyleBackColor = true;
            this.button_OK.Click += new System.EventHandler(this.button_Ok_Click);
            // 
            // checkBox_SelectAll
            // 
            this.checkBox_SelectAll.AutoSize = true;
            this.checkBox_SelectAll.Location = new System.Drawing.Point(56, 308);
            this.checkBox_SelectAll.Name = "checkBox_SelectAll";
            this.checkBox_SelectAll.Size = new System.Drawing.Size(48, 16);
            this.checkBox_SelectAll.TabIndex = 48;
            this.checkBox_SelectAll.Text = "全选";
            this.checkBox_SelectAll.UseVisualStyleBackColor = true;
            this.checkBox_SelectAll.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged);
            // 
            // checkBox_Reserved
            // 
            this.checkBox_Reserved.AutoSize = true;
            this.checkBox_Reserved.Location = new System.Drawing.Point(56, 275);
            this.checkBox_Reserved.Name = "checkBox_Reserved";
            this.checkBox_Reserved.Size = new System.Drawing.Size(108, 16);
            this.checkBox_Reserved.TabIndex = 47;
            this.checkBox_Reserved.Text = "上传预留字段：";
            this.checkBox_Reserved.UseVisualStyleBackColor = true;
            // 
            // checkBox_VoidCashTraceNo
            // 
            this.checkBox_VoidCashTraceNo.AutoSize = true;
            this.checkBox_VoidCashTraceNo.Location = new System.Drawing.Point(56, 242);
            this.checkBox_VoidCashTraceNo.Name = "checkBox_VoidCashTraceNo";
            this.checkBox_VoidCashTraceNo.Size = new System.Drawing.Size(132, 16);
            this.checkBox_VoidCashTraceNo.TabIndex = 46;
            this.checkBox_VoidCashTraceNo.Text = "上传原交易凭证号：";
            this.checkBox_VoidCashTraceNo.UseVisualStyleBackColor = true;
            // 
            // checkBox_CashTraceNo
            // 
            this.checkBox_CashTraceNo.AutoSize = true;
            this.checkBox_CashTraceNo.Location = new System.Drawing.Point(56, 209);
            this.checkBox_CashTraceNo.Name = "checkBox_CashTraceNo";
            this.checkBox_CashTraceNo.Size = new System.Drawing.Size(120, 16);
            this.checkBox_CashTraceNo.TabIndex = 45;
            this.checkBox_CashTraceNo.Text = "上传收银流水号：";
            this.checkBox_CashTraceNo.UseVisualStyleBackColor = true;
            // 
            // checkBox_Amount
            // 
            this.checkBox_Amount.AutoSize = true;
            this.checkBox_Amount.Location = new System.Drawing.Point(56, 176);
            this.checkBox_Amount.Name = "checkBox_Amount";
            this.checkBox_Amount.Size = new System.Drawing.Size(108, 16);
            this.checkBox_Amount.TabIndex = 44;
            this.checkBox_Amount.Text = "上传交易金额：";
            this.checkBox_Amount.UseVisualStyleBackColor = true;
            // 
            // checkBox_CasherNo
            // 
            this.checkBox_CasherNo.AutoSize = true;
            this.checkBox_CasherNo.Location = new System.Drawing.Point(56, 143);
            this.checkBox_CasherNo.Name = "checkBox_CasherNo";
            this.checkBox_CasherNo.Size = new System.Drawing.Size(96, 16);
            this.checkBox_CasherNo.TabIndex = 43;
            this.checkBox_CasherNo.Text = "上传柜员号：";
            this.checkBox_CasherNo.UseVisualStyleBackColor = true;
            // 
            // checkBox_CashregNo
            // 
            this.checkBox_CashregNo.AutoSize = true;
            this.checkBox_CashregNo.Location = new System.Drawing.Point(56, 110);
            this.checkBox_CashregNo.Name = "checkBox_CashregNo";
            this.checkBox_CashregNo.Size = new System.Drawing.Size(120, 16);
            this.checkBox_CashregNo.TabIndex = 42;
            this.checkBox_CashregNo.Text = "上传收银机编号：";
            this.checkBox_CashregNo.UseVisualStyleBackColor = true;
            // 
            // checkBox_CardType
            // 
            this.checkBox_CardType.AutoSize = true;
            this.checkBox_CardType.Location = new System.Drawing.Point(56, 78);
            this.checkBox_CardType.Name = "checkBox_CardType";
            this.checkBox_CardType.Size = new System.Drawing.Size(96, 16);
            this.checkBox_CardType.TabIndex = 41;
            this.checkBox_CardType.Text = "上传卡类型：";
            this.checkBox_CardType.UseVisualStyleBackColor = true;
            // 
            // checkBox_TransType
            // 
            this.checkBox_TransType.AutoSize = true;
            this.checkBox_TransType.Location = new System.Drawing.Point(56, 46);
            this.checkBox_TransType.Name = "checkBox_TransType";
            this.checkBox_TransType.Size = new System.Drawing.Size(108, 16);
            this.checkBox_TransType.TabIndex = 40;
            this.checkBox_TransType.Text = "上传交易类型：";
            this.checkBox_TransType.UseVisualStyleBackColor = true;
            // 
            // checkBox_OperateType
            // 
            this.checkBox_OperateType.AutoSize = true;
            this.checkBox_OperateType.Location = new System.Drawing.Point(56, 14);
            this.checkBox_OperateType.Name = "checkBox_OperateType";
            this.checkBox_OperateType.Size = new System.Drawing.Size(108, 16);
            this.checkBox_OperateType.TabIndex = 39;
            this.checkBox_OperateType.Text = "上传操作类型：";
            this.checkBox_OperateType.UseVisualStyleBackColor = true;
            // 
            // textBox_Reserved
            // 
            this.textBox_Reserved.Location = new System.Drawing.Point(188, 273);
            this.textBox_Reserved.MaxLength = 48;
            this.textBox_Reserved.Name = "textBox_Reserved";
            this.textBox_Reserved.Size = new System.Drawing.Size(144, 21);
            this.textBox_Reserved.TabIndex = 35;
            // 
            // textBox_VoidCashTraceNo
            // 
            this.textBox_VoidCashTraceNo.Location = new System.Drawing.Point(188, 240);
            this.textBox_VoidCashTraceNo.MaxLength = 6;
            this.textBox_VoidCashTraceNo.Name = "textBox_VoidCashTraceNo";
            this.textBox_VoidCashTraceNo.Size = new System.Drawing.Size(144, 21);
            this.textBox_VoidCashTraceNo.TabIndex = 34;
            // 
            // textBox_CashTraceNo
            // 
            this.textBox_CashTraceNo.Location = new System.Drawing.Point(188, 207);
            this.textBox_CashTraceNo.MaxLength = 6;
            this.textBox_CashTraceNo.Name = "textBox_CashTraceNo";
            this.textBox_CashTraceNo.Size = new System.Drawing.Size(144, 21);
            this.textBox_CashTraceNo.TabIndex = 33;
            this.textBox_CashTraceNo.Text = "000001";
            // 
            // textBox_Amount
            // 
            this.textBox_Amount.Location = new System.Drawing.Point(188, 174);
            this.textBox_Amount.MaxLength = 12;
            this.textBox_Amount.Name = "textBox_Amount";
            this.textBox_Amount.Size = new System.Drawing.Size(144, 21);
            this.textBox_Amount.TabIndex = 32;
            this.textBox_Amount.Text = "1";
            // 
            // textBox_CasherNo
            // 
            this.textBox_CasherNo.Location = new System.Drawing.Point(188, 141);
            this.textBox_CasherNo.MaxLength = 6;
            this.textBox_CasherNo.Name = "textBox_CasherNo";
            this.textBox_CasherNo.Size = new System.Drawing.Size(144, 21);
            this.textBox_CasherNo.TabIndex = 31;
            this.textBox_CasherNo.Text = "333333";
            // 
            // textBox_CashregNo
            // 
            this.textBox_CashregNo.Location = new System.Drawing.Point(188, 108);
            this.textBox_CashregNo.MaxLength = 6;
            this.textBox_CashregNo.Name = "textBox_CashregNo";
            this.textBox_CashregNo.Size = new System.Drawing.Size(144, 21);
            this.textBox_CashregNo.TabIndex = 30;
            this.textBox_CashregNo.Text = "222222";
            // 
            // comboBox_CardType
            // 
            this.comboBox_CardType.DataSource = this.tBCardTypeBindingSource;
            this.comboBox_CardType.DisplayMember = "CardType";
            this.comboBox_CardType.FormattingEnabled = true;
            this.comboBox_CardType.Location = new System.Drawing.Point(188, 76);
            this.comboBox_CardType.Name = "comboBox_CardType";
            this.comboBox_CardType.Size = new System.Drawing.Size(144, 20);
            this.comboBox_CardType.TabIndex = 29;
            this.comboBox_CardType.SelectedIndexChanged += new System.EventHandler(this.comboBox_CardType_SelectedIndexChanged);
            // 
            // comboBox_TransType
            // 
            this.comboBox_TransType.DataSource = this.tBTransTypeBindingSource;
            this.comboBox_TransType.DisplayMember = "TransType";
            this.comboBox_TransType.FormattingEnabled = true;
            this.comboBox_TransType.Location = new System.Drawing.Point(188, 44);
            this.comboBox_TransType.Name = "comboBox_TransType";
            this.comboBox_TransType.Size = new System.Drawing.Size(144, 20);
            this.comboBox_TransType.TabIndex = 28;
            // 
            // comboBox_OperateType
            // 
            this.comboBox_OperateType.DataSource = this.tBOperateTypeBindingSource;
            this.comboBox_OperateType.DisplayMember = "OperateType";
            this.comboBox_OperateType.FormattingEnabled = true;
            this.comboBox_OperateType.Location = new System.Drawing.Point(188, 12);
            this.comboBox_OperateType.Name = "comboBox_OperateType";
            this.comboBox_OperateType.Size = new System.Drawing.Size(144, 20);
            this.comboBox_OperateType.TabIndex = 27;
            this.comboBox_OperateType.Tag = "";
            // 
            // tabPage1
            // 
            this.tabPage1.Controls.Add(this.label5);
            this.tabPage1.Controls.Add(this.button_NET_Refound);
            this.tabPage1.Controls.Add(this.button_NET_Void);
            this.tabPage1.Controls.Add(this.button_NET_Sale);
            this.tabPage1.Controls.Add(this.panel2);
            this.tabPage1.Controls.Add(this.label2);
            this.tabPage1.Controls.Add(this.label1);
            this.tabPage1.Controls.Add(this.button_RS232_Refound);
            this.tabPage1.Controls.Add(this.button_RS232_Void);
            this.tabPage1.Controls.Add(this.button_RS232_Sale);
            this.tabPage1.Controls.Add(this.button_RS232_Settle);
            this.tabPage1.Controls.Add(this.button_RS232_Login);
            this.tabPage1.Controls.Add(this.button_RS232_Init);
            this.tabPage1.Controls.Add(this.pictureBox4);
            this.tabPage1.Controls.Add(this.pictureBox3);
            this.tabPage1.Controls.Add(this.pictureBox2);
            this.tabPage1.Controls.Add(this.pictureBox1);
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(600, 376);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "快速交易";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.ForeColor = System.Drawing.Color.Red;
            this.label5.Location = new System.Drawing.Point(362, 233);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(173, 12);
            this.label5.TabIndex = 22;
            this.label5.Text = "以下功能仅限于应用管理器系列";
            // 
            // button_NET_Refound
            // 
            this.button_NET_Refound.Location = new System.Drawing.Point(361, 319);
            this.button_NET_Refound.Name = "button_NET_Refound";
            this.button_NET_Refound.Size = new System.Drawing.Size(91, 23);
            this.button_NET_Refound.TabIndex = 21;
            this.button_NET_Refound.Text = "退  货";
            this.button_NET_Refound.UseVisualStyleBackColor = true;
            this.button_NET_Refound.Click += new System.EventHandler(this.button_NET_Refound_Click);
            // 
            // button_NET_Void
            // 
            this.button_NET_Void.Location = new System.Drawing.Point(361, 289);
            this.button_NET_Void.Name = "button_NET_Void";
            this.button_NET_Void.Size = new System.Drawing.Size(91, 23);
            this.button_NET_Void.TabIndex = 20;
            this.button_NET_Void.Text = "撤  销";
            this.button_NET_Void.UseVisualStyleBackColor = true;
            this.button_NET_Void.Click += new System.EventHandler(this.button_NET_Void_Click);
            // 
            // button_NET_Sale
            // 
            this.button_NET_Sale.Location = new System.Drawing.Point(361, 259);
            this.button_NET_Sale.Name = "button_NET_Sale";
            this.button_NET_Sale.Size = new System.Drawing.Size(91, 23);
            this.button_NET_Sale.TabIndex = 19;
            this.button_NET_Sale.Text = "消  费";
            this.button_NET_Sale.UseVisualStyleBackColor = true;
            this.button_NET_Sale.Click += new System.EventHandler(this.button_NET_Sale_Click);
            // 
            // panel2
            // 
            this.panel2.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.panel2.Controls.Add(this.radioButton_TP1_ShowTransLog_0);
            this.panel2.Controls.Add(this.radioButton_TP1_ShowTransLog_1);
            this.panel2.Location = new System.Drawing.Point(361, 36);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(91, 22);
            this.panel2.TabIndex = 15;
            // 
            // radioButton_TP1_ShowTransLog_0
            // 
            this.radioButton_TP1_ShowTransLog_0.AutoSize = true;
            this.radioButton_TP1_ShowTransLog_0.Location = new System.Drawing.Point(53, 3);
            this.radioButton_TP1_ShowTransLog_0.Name = "radioButton_TP1_ShowTransLog_0";
            this.radioButton_TP1_ShowTransLog_0.Size = new System.Drawing.Size(35, 16);
            this.radioButton_TP1_ShowTransLog_0.TabIndex = 1;
            this.radioButton_TP1_ShowTransLog_0.TabStop = true;
            this.radioButton_TP1_ShowTransLog_0.Text = "否";
            this.radioButton_TP1_ShowTransLog_0.UseVisualStyleBackColor = true;
            // 
            // radioButton_TP1_ShowTransLog_1
            // 
            this.radioButton_TP1_ShowTransLog_1.AutoSize = true;
            this.radioButton_TP1_ShowTransLog_1.Checked = true;
            this.radioButton_TP1_ShowTransLog_1.Location = new System.Drawing.Point(3, 3);
            this.radioButton_TP1_ShowTransLog_1.Name = "radioButton_TP1_ShowTransLog_1";
            this.radioButton_TP1_ShowTransLog_1.Size = new System.Drawing.Size(35, 16);
            this.radioButton_TP1_ShowTransLog_1.TabIndex = 0;
            this.radioButton_TP1_ShowTransLog_1.TabStop = true;
            this.radioButton_TP1_ShowTransLog_1.Text = "是";
            this.radioButton_TP1_ShowTransLog_1.UseVisualStyleBackColor = true;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.ForeColor = System.Drawing.Color.Red;
            this.label2.Location = new System.Drawing.Point(359, 21);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(221, 12);
            this.label2.TabIndex = 14;
            this.label2.Text = "交易后是否自动切换到“交易日志”界面";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.ForeColor = System.Drawing.Color.Red;
            this.label1.Location = new System.Drawing.Point(362, 91);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(173, 12);
            this.label1.TabIndex = 13;
            this.label1.Text = "以下功能仅限于管理器标准系列";
            // 
            // button_RS232_Refound
            // 
            this.button_RS232_Refound.Location = new System.Drawing.Point(480, 179);
            this.button_RS232_Refound.Name = "button_RS232_Refound";
            this.button_RS232_Refound.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Refound.TabIndex = 12;
            this.button_RS232_Refound.Text = "一体机退货";
            this.button_RS232_Refound.UseVisualStyleBackColor = true;
            this.button_RS232_Refound.Click += new System.EventHandler(this.button_RS232_Refound_Click);
            // 
            // button_RS232_Void
            // 
            this.button_RS232_Void.Location = new System.Drawing.Point(480, 149);
            this.button_RS232_Void.Name = "button_RS232_Void";
            this.button_RS232_Void.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Void.TabIndex = 11;
            this.button_RS232_Void.Text = "一体机撤销";
            this.button_RS232_Void.UseVisualStyleBackColor = true;
            this.button_RS232_Void.Click += new System.EventHandler(this.button_RS232_Void_Click);
            // 
            // button_RS232_Sale
            // 
            this.button_RS232_Sale.Location = new System.Drawing.Point(480, 119);
            this.button_RS232_Sale.Name = "button_RS232_Sale";
            this.button_RS232_Sale.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Sale.TabIndex = 10;
            this.button_RS232_Sale.Text = "一体机消费";
            this.button_RS232_Sale.UseVisualStyleBackColor = true;
            this.button_RS232_Sale.Click += new System.EventHandler(this.button_RS232_Sale_Click);
            // 
            // button_RS232_Settle
            // 
            this.button_RS232_Settle.Location = new System.Drawing.Point(361, 179);
            this.button_RS232_Settle.Name = "button_RS232_Settle";
            this.button_RS232_Settle.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Settle.TabIndex = 9;
            this.button_RS232_Settle.Text = "一体机结算";
            this.button_RS232_Settle.UseVisualStyleBackColor = true;
            this.button_RS232_Settle.Click += new System.EventHandler(this.button_RS232_Settle_Click);
            // 
            // button_RS232_Login
            // 
            this.button_RS232_Login.Location = new System.Drawing.Point(361, 149);
            this.button_RS232_Login.Name = "button_RS232_Login";
            this.button_RS232_Login.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Login.TabIndex = 8;
            this.button_RS232_Login.Text = "一体机签到";
            this.button_RS232_Login.UseVisualStyleBackColor = true;
            this.button_RS232_Login.Click += new System.EventHandler(this.button_RS232_Login_Click);
            // 
            // button_RS232_Init
            // 
            this.button_RS232_Init.Location = new System.Drawing.Point(361, 119);
            this.button_RS232_Init.Name = "button_RS232_Init";
            this.button_RS232_Init.Size = new System.Drawing.Size(91, 23);
            this.button_RS232_Init.TabIndex = 7;
            this.button_RS232_Init.Text = "一体机初始化";
            this.button_RS232_Init.UseVisualStyleBackColor = true;
            this.button_RS232_Init.Click += new System.EventHandler(this.button_RS232_Init_Click);
            // 
            // pictureBox4
            // 
            this.pictureBox4.Image = global::WinDllCsharpDemo.Properties.Resources.ps100c;
            this.pictureBox4.Location = new System.Drawing.Point(8, 278);
            this.pictureBox4.Name = "pictureBox4";
            this.pictureBox4.Size = new System.Drawing.Size(82, 83);
            this.pictureBox4.TabIndex = 6;
            this.pictureBox4.TabStop = false;
            // 
            // pictureBox3
            // 
            this.pictureBox3.Image = global::WinDllCsharpDemo.Properties.Resources.ps100b;
            this.pictureBox3.Location = new System.Drawing.Point(131, 278);
            this.pictureBox3.Name = "pictureBox3";
            this.pictureBox3.Size = new System.Drawing.Size(82, 83);
            this.pictureBox3.TabIndex = 5;
            this.pictureBox3.TabStop = false;
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::WinDllCsharpDemo.Properties.Resources.ps100a;
            this.pictureBox2.Location = new System.Drawing.Point(251, 279);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(82, 82);
            this.pictureBox2.TabIndex = 4;
            this.pictureBox2.TabStop = false;
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::WinDllCsharpDemo.Properties.Resources.ps100;
            this.pictureBox1.Location = new System.Drawing.Point(8, 21);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(325, 238);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 3;
            this.pictureBox1.TabStop = false;
            // 
            // tabControl_Trans
            // 
            this.tabControl_Trans.Controls.Add(this.tabPage1);
            this.tabControl_Trans.Controls.Add(this.tabPage2);
            this.tabControl_Trans.Controls.Add(this.tabPage3);
            this.tabControl_Trans.Controls.Add(this.tabPage4);
            this.tabControl_Trans.Controls.Add(this.tabPage5);
            this.tabControl_Trans.Location = new System.Drawing.Point(12, 28);
            this.tabControl_Trans.Name = "tabControl_Trans";
            this.tabControl_Trans.SelectedIndex = 0;
            this.tabControl_Trans.Size = new System.Drawing.Size(608, 402);
            this.tabControl_Trans.TabIndex = 18;
            // 
            // radioButton1
            // 
            this.radioButton1.Location = new System.Drawing.Point(0, 0);
            this.radioButton1.Name = "radioButton1";
            this.radioButton1.Size = new System.Drawing.Size(104, 24);
            this.radioButton1.TabIndex = 0;
            // 
            // radioButton2
            // 
            this.radioButton2.Location = new System.Drawing.Point(0, 0);
            this.radioButton2.Name = "radioButton2";
            this.radioButton2.Size = new System.Drawing.Size(104, 24);
            this.radioButton2.TabIndex = 0;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(624, 442);
            this.Controls.Add(this.tabControl_Trans);
            this.Controls.Add(this.menuStrip1);
            this.MainMenuStrip = this.menuStrip1;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(640, 480);
            this.MinimumSize = new System.Drawing.Size(640, 480);
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "明川动态库调试软件（Ver: 2013.11.14.1） ";
            this.Load += new System.EventHandler(this.Form1_Load);
            ((System.ComponentModel.ISupportInitialize)(this.tBTransTypeBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dBdemoDataSet)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.tBOperateTypeBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.tBCardTypeBindingSource)).EndInit();
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.tabPage5.ResumeLayout(false);
            this.tabPage5.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel_GLQ_BorT.ResumeLayout(false);
            this.panel_GLQ_BorT.PerformLayout();
            this.panel_DorP.ResumeLayout(false);
            this.panel_DorP.PerformLayout();
            this.tabPage4.ResumeLayout(false);
            this.tabPage4.PerformLayout();
            this.panel7_TP4.ResumeLayout(false);
            this.panel7_TP4.PerformLayout();
            this.panel6_TP4.ResumeLayout(false);
            this.panel6_TP4.PerformLayout();
            this.panel5_TP4.ResumeLayout(false);
            this.panel5_TP4.PerformLayout();
            this.panel4_TP4.ResumeLayout(false);
            this.panel4_TP4.PerformLayout();
            this.panel3_TP4.ResumeLayout(false);
            this.panel3_TP4.PerformLayout();
            this.panel2_TP4.ResumeLayout(false);
            this.panel2_TP4.PerformLayout();
            this.panel1_TP4.ResumeLayout(false);
            this.panel1_TP4.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tPCardIpPortBindingSource)).EndInit();
            this.tabPage3.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.tabPage2.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.tabPage1.ResumeLayout(false);
            this.tabPage1.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox4)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox3)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.tabControl_Trans.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
