/*
 * Runs a modal point-of-sale dialog that finds a VIP member by card code, by a name, phone or
 * certificate value, or by a payment code, and hands the chosen member back to the caller.
 * CheckVipCode is the hub: Load, Enter, OK and card reads all route through it. It queries the
 * local database, falls back to an online lookup when nothing matches locally, opens a selection
 * dialog when several members match, and refreshes point balances. Its results live in private
 * fields, which the text-changed handlers reset whenever the card or name text changes under a
 * loaded member. btnOK_Click then re-checks, validates those fields, writes them as one Data
 * element string into Tag, sets blnOK to true and closes; card readers feed the same path through
 * a scanner component or through a keystroke buffer that a timer flushes.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using System.Data;
using System.IO;
using System.Text;
using System.Drawing.Design;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.TouchKeys;


namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 录入Vip卡号 功能摘要修改
    /// </summary>
    public class frmVipCardCode : UFormBase
    {
        private System.Collections.Hashtable hashVipConsumerID = new System.Collections.Hashtable();
        /// <summary>
        /// Snapshot of the card box text, taken by btnOK_Click and by the Enter key path each time
        /// they run CheckVipCode, whether the check passes or fails.
        /// </summary>
        private string m_CheckVipCardCode = "";
        /// <summary>
        /// Result of the last local query in CheckVipCode. When that query returns several rows and
        /// a choice is needed, its first table is what SelectVipConsumer lists.
        /// </summary>
        private DataSet objDs = new DataSet();
        /// <summary>
        /// Card type of the matched member, copied from fchrVIPCardTypeID. btnOK_Click refuses to
        /// close while it is empty and writes it out as the VipDiscountLevelID attribute.
        /// </summary>
        private string VIPCardTypeID = "";
        private string vipCodeSelected = "";//双击选择的会员卡号
        private string strVIPPointPayRuleID = ""; //取自VIPCardClass表
        private string strVIPCardClassID = "";//取自VIPCardClass表
        private string strAddPointRuleID = "";//取自VIPCardClass表
        private string strBirthYear = "";//取自VipConsumer表
        private string strBirthMonth = "";//取自VipConsumer表
        private string strBirthDay = "";//取自VipConsumer表
        /// <summary>
        /// The five payment-code fields below are filled only when CheckVipCode resolves a payment
        /// code, and btnOK_Click copies each of them into the result string unchanged. They keep
        /// their values across later checks in the same dialog.
        /// </summary>
        private double cashCodeTopGatheringMoney = 0;//付款码生成的最大金额;
        private double cashCodeBeforeMoney = 0;//付款码生成时金额
        private double cashCodeBeforeDisMoney = 0;//付款码生成时折让金额
        private string cashCodeMobilePhone = "";//付款码客户的手机号;
        private string cashCodeMemo = "";//付款码备注
        private string cashCode = "";//生成小票时 写入数据库的付款码
        /// <summary>
        /// Source column of the matched member. CheckNeedCard waives the card-required rule for one
        /// particular value of it.
        /// </summary>
        private string fchrSource = "";
        /// <summary>
        /// Bill date as text, supplied through the BillDate property or the Tag list in Load.
        /// CheckVipCode fills it with the current time when it is empty, and the date checks
        /// compare only its date part.
        /// </summary>
        private string billDate = "";

        /// <summary>
        /// 记录当前单据日期
        /// </summary>
        public string BillDate
        {
            get { return billDate; }
            set { billDate = value; }
        }
        /// <summary>
        /// Point detail returned by the online point query. It is applied to the local VipConsumer
        /// totals only when it has exactly one row and seven columns.
        /// </summary>
        private DataTable dtPoint = new DataTable();
        /// <summary>
        /// Card codes already settled for this member. While it is non-empty, OK emits it instead
        /// of the raw box text, CheckVipCode skips splitting multi-card rows, and editing the name
        /// box no longer resets the member.
        /// </summary>
        private string strCodeSelected = "";//已选择的会员卡号
        /// <summary>
        /// Member id picked through SelectVipConsumer.
        /// </summary>
        private string strVipIDSelected = "";
        /// <summary>
        /// Outcome flag for the caller. It is true only when a result string has been written to
        /// Tag just before Close; cancel and Escape set it false.
        /// </summary>
        public bool blnOK
        {
            get { return m_blnOK; }
            set { m_blnOK = value; }
        }

        private bool m_blnOK;
        private ToolTip objToolTip = new ToolTip();
        /// <summary>
        /// Starts true and is cleared by the Activated handler only in reader mode while the timer
        /// is idle. ReadCardByEquipment does nothing while it is true.
        /// </summary>
        private bool OnlyWriteByInPutRate = true;
        /// <summary>
        /// Keystroke buffer for reader mode. TextBox_KeyPress collects characters here instead of
        /// letting them reach the card box, and ReadCardByEquipment flushes it.
        /// </summary>
        private string pressTempString = "";

        /// <summary>
        /// Marks that a member has already been confirmed. In CheckVipCode's zero-row offline path
        /// it decides whether a disconnected online service ends the lookup instead of querying
        /// online.
        /// </summary>
        private bool isChecked = false;
        /// <summary>
        /// Id of the currently loaded member. When it is set, CheckVipCode queries that member
        /// directly instead of calling the search procedure; both text-changed handlers clear it so
        /// that edited input starts a fresh search.
        /// </summary>
        private string strVipConsumerID;
        private UTextInfo txtVIPCard;
        private UNumbericText txtIntegral;
        private UTextInfo txtConsumerName;
        private System.ComponentModel.IContainer components;
        public System.Windows.Forms.TreeView treeView1;
        private System.Windows.Forms.ToolTip toolTip1;
        /// <summary>
        /// Form width right after the designer layout. CheckVipCode only updates the member tree
        /// while the form is exactly twice this wide.
        /// </summary>
        private int formWidth;
        private System.Windows.Forms.RichTextBox label2;
        private System.Windows.Forms.GroupBox groupBox1;

        private UTextInfo txtVIPCardClassName;
        private bool isFastFocus;
        private UButton btAdd;
        private UButton btnOK1;
        private UButton BtnCancel1;
        private System.Windows.Forms.Timer timer1;
        /// <summary>
        /// Supplies the reader interval used by StartTime and the minimum read length used by
        /// ReadCardByEquipment, after GetReadConfig has loaded them in the Activated handler.
        /// </summary>
        private BusinesOperate businesOperate = new BusinesOperate();
        /// <summary>
        /// Last point balance from the online query. When a known member yields several rows,
        /// CheckVipCode overwrites the points box only while this is zero, so a balance already
        /// fetched online is kept.
        /// </summary>
        private double iBalance = 0;

        /// <summary>
        /// Whether the member's card class requires a card code. It is taken from the fintCard
        /// column and enforced by CheckNeedCard.
        /// </summary>
        private bool needCard = false;
        /// <summary>
        /// Discount rate text of the member's card type. btnOK_Click refuses to finish while it is
        /// empty.
        /// </summary>
        private string fdecvipdiscountrate = "";
        /// <summary>
        /// 微信ID
        /// </summary>
        private string fintWechatID = "";
        /// <summary>
        /// 微信OPENID
        /// </summary>
        private string fchrOpenID = "";
        /// <summary>
        /// 手机号
        /// </summary>
        private string fchrVIPMobilePhone = "";
        private UTextInfo uTextInfo1;
        private CardScanner cardScanner1;
        private UTextInfo txtCashCode;
        private CardScanner cardScanner2;
        private string fintDiscountModle;
        private bool IsConnecttion = false;
        /// <summary>
        /// Set in Load when the fourth Tag entry is the text 1. It forces the selection dialog for
        /// multi-row results even when a member id is already known.
        /// </summary>
        private bool isVipFromOwe = false;
        ReadCardEquipment.ReadCardBaseFactory cardcom;
        ReadCardEquipment.IReadCardBase Icardcom;//读卡设备组件基类初始化
        /// <summary>
        /// One-shot flag raised by StartTime and consumed by the first timer tick, so each burst of
        /// keystrokes is flushed once.
        /// </summary>
        private bool TimerTranFlag = false;
        /// <summary>
        /// Builds the designer layout, then applies hint texts, the point format, button images and
        /// focus colours. It also hooks the handlers that reset member state and filter card-box
        /// keystrokes.
        /// </summary>
        public frmVipCardCode()
        {
            InitializeComponent();

            // Captured after InitializeComponent, so this is the designer width that CheckVipCode
            // compares against.
            formWidth = this.Width;//录入VIP卡号窗口原始宽度
            txtVIPCard.BackText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0232;
            txtConsumerName.BackText = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0231;
            txtIntegral.Format = SysPara.FormatVIPPoint();
            // These two handlers drop the loaded member when the card or name text changes, so a
            // stale member id is not reused for new input.
            txtVIPCard.TextChanged +=new CustomEventHandler(txtVIPCard_TextChanged);
            txtConsumerName.TextChanged +=new CustomEventHandler(txtConsumerName_TextChanged);

            //保证护按钮颜色和窗口背景色一致
            btnOK1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            // Each button gets its normal and pressed background images from disk and is resized
            // to the normal image. A missing image file makes the constructor throw.
            SetBtnStyle(ref this.btnOK1, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.btnOK1.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnOK1.BackColor=Color.Transparent;
            BtnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134))); ;
            SetBtnStyle(ref this.BtnCancel1, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.BtnCancel1.BackgroundImageLayout = ImageLayout.Stretch;
            this.BtnCancel1.BackColor = Color.Transparent;
            btAdd.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134))); ;
            SetBtnStyle(ref this.btAdd, "", "formBtn.png", "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.btAdd.BackgroundImageLayout = ImageLayout.Stretch;
            this.btAdd.BackColor = Color.Transparent;
            this.txtVIPCard.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            this.txtConsumerName.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            this.txtVIPCardClassName.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);

            // An empty context menu replaces the default one, so right-clicking the card box
            // offers no editing commands.
            txtVIPCard.TextBox.ContextMenu = new ContextMenu();
            // The inner text box gets the keystroke filter used in reader mode and the handler
            // that clears the scanner's cached code when the box is emptied.
            txtVIPCard.TextBox.TextBox.KeyPress += TextBox_KeyPress;
            txtVIPCard.TextBox.TextBox.TextChanged += TextBox_TextChanged;
        }
        //显示易联付款码
        private void ChangeDisplayStyle(bool isYLCashCodeShow)
        {
            // Only the hidden case is handled. The payment-code row is removed and every field
            // moves up one row, for example the card box from y 56 to 16 and the points box from
            // 173 to 133, and the form shrinks to match. Passing true leaves the designer layout
            // as it is.
            if (!isYLCashCodeShow)
            {
                this.Size = new Size(514, 271);
                this.MainPanel.Size = new Size(506, 186);
                this.BottomPanel.Size = new Size(514, 57);
                this.btAdd.Location = new Point(107, 8);
                this.btnOK1.Location = new Point(212, 8); ;
                this.BtnCancel1.Location = new Point(317, 8); ;
                txtCashCode.Visible = false;
                txtVIPCard.Location = new Point(8,16);
                txtConsumerName.Location = new Point(8,55);
                txtVIPCardClassName.Location = new Point(8,94);
                txtIntegral.Location = new Point(8,133);
            }

        }
        /// <summary>
        /// Sets the foreground, background and pressed images of a button. An empty name skips that
        /// image, and the background image also sets the button size.
        /// </summary>
        private void SetBtnStyle(ref UButton btn,string imageName,string backImage,string mousedownImage,System.Drawing.Color fontColor)
        {

            Image image;
            if (!imageName.Equals(""))
            {
                image = this.getImage(imageName);
                btn.Image = image;
            }
            if (!backImage.Equals(""))
            {
                image = this.getImage(backImage);
                btn.BackgroundImage = image;
                btn.Size = new Size(image.Width,image.Height);
            }
            if (!mousedownImage.Equals(""))
            {
                image = this.getImage(mousedownImage);
                btn.MouseDownBackgroundImage = image;
            }
           
            btn.ForeColor=fontColor;
        }
        /// <summary>
        /// Loads an image from an Images folder next to the startup folder: a startup folder X\Bin
        /// resolves formBtn.png to X\Images\formBtn.png. The Bitmap constructor throws if the file
        /// cannot be loaded.
        /// </summary>
        public System.Drawing.Image getImage(string ImageName)
        {
            DirectoryInfo dirInfo = new DirectoryInfo(Application.StartupPath);
            string strpath = System.IO.Path.Combine(System.IO.Path.Combine(dirInfo.Parent.FullName, "Images"), ImageName);
            System.Drawing.Image image = new System.Drawing.Bitmap(strpath);
            return image;
        }
        void txtConsumerName_TextChanged(object sender, gerenalEventAgrs e)
        {
            // Resets the member only when one is loaded and no card code has been settled, so
            // editing the name after a card was chosen keeps the member. The card handler below
            // resets without that condition.
            if (!string.IsNullOrEmpty(this.strVipConsumerID) && string.IsNullOrEmpty(strCodeSelected))
            {
                isChecked = false;
               strVipConsumerID = null;
               vipCodeSelected = "";
               strCodeSelected = "";
               strVipIDSelected = "";
            }
        }

        void txtVIPCard_TextChanged(object sender, gerenalEventAgrs e)
        {
            // Any edit of the card text while a member is loaded clears the member id and every
            // selection, including strCodeSelected, so the next check runs as a fresh search.
            if (!string.IsNullOrEmpty(this.strVipConsumerID)  )
            {
                isChecked = false;
                strVipConsumerID = null;
                vipCodeSelected = "";
                strCodeSelected = "";
                strVipIDSelected = "";
            }
        }

        /// <summary>
        /// 资源清理
        /// </summary>
        protected override void Dispose( bool disposing )
		{
			// Owned components such as the timer and the scanners are released only on an explicit
			// dispose, not during finalization.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.TreeNode treeNode2 = new System.Windows.Forms.TreeNode("示例会员");
            this.treeView1 = new System.Windows.Forms.TreeView();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.label2 = new System.Windows.Forms.RichTextBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.txtVIPCardClassName = new UFIDA.Retail.Components.UTextInfo();
            this.txtVIPCard = new UFIDA.Retail.Components.UTextInfo();
            this.txtIntegral = new UFIDA.Retail.Components.UNumbericText();
            this.txtConsumerName = new UFIDA.Retail.Components.UTextInfo();
            this.btAdd = new UFIDA.Retail.Components.UButton();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.btnOK1 = new UFIDA.Retail.Components.UButton();
            this.BtnCancel1 = new UFIDA.Retail.Components.UButton();
            this.uTextInfo1 = new UFIDA.Retail.Components.UTextInfo();
            this.cardScanner1 = new UFIDA.Retail.RetailReceipt.CardScanner(this.components);
            this.txtCashCode = new UFIDA.Retail.Components.UTextInfo();
            this.cardScanner2 = new UFIDA.Retail.RetailReceipt.CardScanner(this.components);
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();

            this.MainPanel.Controls.Add(this.txtCashCode);
            this.MainPanel.Controls.Add(this.txtConsumerName);
            this.MainPanel.Controls.Add(this.txtIntegral);
            this.MainPanel.Controls.Add(this.txtVIPCardClassName);
            this.MainPanel.Controls.Add(this.txtVIPCard);
            this.MainPanel.Size = new System.Drawing.Size(506, 220);
            this.BottomPanel.Controls.Add(this.BtnCancel1);
            this.BottomPanel.Controls.Add(this.uTextInfo1);
            this.BottomPanel.Controls.Add(this.btnOK1);
            this.BottomPanel.Controls.Add(this.btAdd);
            this.BottomPanel.Location = new System.Drawing.Point(0, 248);
            this.BottomPanel.Size = new System.Drawing.Size(514, 57);
            this.BottomPanel.Controls.SetChildIndex( this.btAdd, 0 );
            this.BottomPanel.Controls.SetChildIndex( this.btnOK1, 0 );
            this.BottomPanel.Controls.SetChildIndex( this.uTextInfo1, 0 );
            this.BottomPanel.Controls.SetChildIndex( this.BtnCancel1, 0 );
            this.BottomPanel.Controls.SetChildIndex( this.btnOK, 0 );
            this.BottomPanel.Controls.SetChildIndex( this.btnCancel, 0 );
            // 
            // txtVIPCardClassName
            // 
            this.txtVIPCardClassName.AllowChars = "";
            this.txtVIPCardClassName.AllowSpace = false;
            this.txtVIPCardClassName.AutoCaptionWidth = false;
            this.txtVIPCardClassName.AutoTitleWidth = "False";
            this.txtVIPCardClassName.BackColor = System.Drawing.Color.Transparent;
            this.txtVIPCardClassName.BackText = null;
            this.txtVIPCardClassName.BorderColor = System.Drawing.Color.Silver;
            this.txtVIPCardClassName.Caption = "客户级别:";
            this.txtVIPCardClassName.CaptionBackColor = System.Drawing.Color.Transparent;
            
            this.txtVIPCardClassName.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtVIPCardClassName.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtVIPCardClassName.ColSpan = 1;
            this.txtVIPCardClassName.DenyChars = "";
            this.txtVIPCardClassName.EnableControl = "True";
            this.txtVIPCardClassName.Enabled = false;
            this.txtVIPCardClassName.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtVIPCardClassName.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtVIPCardClassName.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtVIPCardClassName.InincludedSQL = "";
            this.txtVIPCardClassName.Location = new Point(8,134);
            this.txtVIPCardClassName.Name = "txtVIPCardClassName";
            this.txtVIPCardClassName.QueryValue = "";
            this.txtVIPCardClassName.Size = new System.Drawing.Size(490, 33);
            this.txtVIPCardClassName.TabIndex = 19;
            this.txtVIPCardClassName.TabStop = false;
            this.txtVIPCardClassName.TextDataType = "text";
            this.txtVIPCardClassName.TextImeMode = "NoControl";
            this.txtVIPCardClassName.TextMaxLen = "100";
            this.txtVIPCardClassName.ToolTips = "客户级别";
            this.txtVIPCardClassName.Validation = false;
			// 
			// txtvipcard
			// 
			this.txtVIPCard.AllowChars = "";
			this.txtVIPCard.AllowSpace = false;
			this.txtVIPCard.AutoCaptionWidth = false;
			this.txtVIPCard.AutoTitleWidth = "False";
			this.txtVIPCard.BackColor = System.Drawing.Color.Transparent;
			this.txtVIPCard.BackText = null;
            this.txtVIPCard.BorderColor = System.Drawing.Color.Silver;
            this.txtVIPCard.Caption = "卡   号:";
            this.txtVIPCard.CaptionBackColor = System.Drawing.Color.Transparent;
           
            this.txtVIPCard.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtVIPCard.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtVIPCard.CausesValidation = false;
			this.txtVIPCard.ColSpan = 1;
			this.txtVIPCard.DenyChars = "";
			this.txtVIPCard.EnableControl = "True";
            this.txtVIPCard.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtVIPCard.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtVIPCard.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtVIPCard.InincludedSQL = "";
            this.txtVIPCard.Location = new System.Drawing.Point(8, 56);
			this.txtVIPCard.Name = "txtVIPCard";
			this.txtVIPCard.QueryValue = "";
			this.txtVIPCard.Size = new System.Drawing.Size(490, 33);
			this.txtVIPCard.TabIndex = 1;
			this.txtVIPCard.TextDataType = "text";
			this.txtVIPCard.TextImeMode = "NoControl";
			this.txtVIPCard.TextMaxLen = "30";
			this.txtVIPCard.ToolTips = "VIP卡号:　";
			this.txtVIPCard.Validation = false;
			this.txtVIPCard.Enter += new System.EventHandler(this.txtVIPCard_Enter);
			this.txtVIPCard.Leave += new System.EventHandler(this.txtVIPCard_Leave);
			this.txtVIPCard.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtVIPCard_KeyDown);
			// 
			// txtintegral
			// 
			this.txtIntegral.AllowNull = false;
			this.txtIntegral.AutoCaptionWidth = false;
			this.txtIntegral.BackColor = System.Drawing.Color.Transparent;

            this.txtIntegral.Caption = "积分余额:";
			this.txtIntegral.ColSpan = 1;
			this.txtIntegral.ControlValue = "0.00";
			this.txtIntegral.EnableControl = "True";
			this.txtIntegral.Enabled = false;
            this.txtIntegral.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtIntegral.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
			this.txtIntegral.Format = "0.00";
			this.txtIntegral.IsTouchPanelStyle = true;
			this.txtIntegral.Location = new System.Drawing.Point(8,173);
			this.txtIntegral.MaxValue = 1.7976931348623157E+308;
			this.txtIntegral.MinValue = -1.7976931348623157E+308;
			this.txtIntegral.Name = "txtIntegral";
			this.txtIntegral.QueryValue = "0.00";
			this.txtIntegral.Size = new System.Drawing.Size(490, 33);
			this.txtIntegral.TabIndex = 5;
			this.txtIntegral.TabStop = false;
			this.txtIntegral.TextBackColor = System.Drawing.Color.White;
			this.txtIntegral.TextBorderColor = System.Drawing.Color.Silver;
            this.txtIntegral.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtIntegral.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtIntegral.TextMaxLen = "22";
			this.txtIntegral.ToolTips = "积分余额:　";
			// 
			// txtconsumername
			// 
			this.txtConsumerName.AllowChars = "";
			this.txtConsumerName.AllowSpace = false;
			this.txtConsumerName.AutoCaptionWidth = false;
			this.txtConsumerName.AutoTitleWidth = "False";
			this.txtConsumerName.BackColor = System.Drawing.Color.Transparent;
			this.txtConsumerName.BackText = null;
            this.txtConsumerName.BorderColor = System.Drawing.Color.Silver;
            this.txtConsumerName.Caption = "所属客户:";
            this.txtConsumerName.CaptionBackColor = System.Drawing.Color.Transparent;
           
            this.txtConsumerName.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtConsumerName.CaptionForeColor = System.Drawing.SystemColors.ControlText;
			this.txtConsumerName.ColSpan = 1;
			this.txtConsumerName.DenyChars = "";
			this.txtConsumerName.EnableControl = "True";
            this.txtConsumerName.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtConsumerName.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtConsumerName.GotFocusBorderColor = System.Drawing.Color.Silver;
			this.txtConsumerName.InincludedSQL = "";
			this.txtConsumerName.Location = new System.Drawing.Point(8,95);
			this.txtConsumerName.Name = "txtConsumerName";
			this.txtConsumerName.QueryValue = "";
			this.txtConsumerName.Size = new System.Drawing.Size(490, 33);
			this.txtConsumerName.TabIndex = 2;
			this.txtConsumerName.TextDataType = "text";
			this.txtConsumerName.TextImeMode = "NoControl";
			this.txtConsumerName.TextMaxLen = "30";
			this.txtConsumerName.ToolTips = "所属客户:　";
			this.txtConsumerName.Validation = false;
			this.txtConsumerName.Enter += new System.EventHandler(this.txtConsumerName_Enter);
			this.txtConsumerName.Leave += new System.EventHandler(this.txtConsumerName_Leave);
			// 
			// btadd
			// 
			this.btAdd.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
			this.btAdd.AutoSizeWithBackgroudImage = true;
			this.btAdd.BorderColor = System.Drawing.SystemColors.ControlText;
			this.btAdd.BorderSize = 1;
			this.btAdd.DialogResult = System.Windows.Forms.DialogResult.None;
			this.btAdd.DisabledBackgroundImage = null;
			this.btAdd.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btAdd.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btAdd.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btAdd.GroupName = "";
			this.btAdd.HightLightBackColor = System.Drawing.SystemColors.Control;
			this.btAdd.HightLightBackgroundImage = null;
			this.btAdd.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btAdd.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btAdd.HightLightForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btAdd.Image = null;
			this.btAdd.IsHightLight = false;
			this.btAdd.IsLinearGradientBack = false;
			this.btAdd.IsRoundCorner = false;
			this.btAdd.LinearGradientFrontColor = System.Drawing.Color.White;
			this.btAdd.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			this.btAdd.LinearGradientScale = 1F;
			this.btAdd.Location = new System.Drawing.Point(107, 8);
			this.btAdd.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.btAdd.MouseDownBackColor = System.Drawing.SystemColors.Control;
			this.btAdd.MouseDownBackgroundImage = null;
            this.btAdd.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btAdd.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btAdd.MouseEnterBackgroundImage = null;
			this.btAdd.Name = "btAdd";
			this.btAdd.Size = new System.Drawing.Size(80, 39);
			this.btAdd.TabIndex = 21;
			this.btAdd.Text = "添加(&A)";
			this.btAdd.TextImagePadding = 0;
			this.btAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.btAdd.TextWrap = true;
			this.btAdd.Title = "";
			this.btAdd.TitleFont = new System.Drawing.Font("宋体", 9F);
			this.btAdd.ToolTips = "";
			this.btAdd.VKCode = ((short)(0));
			this.btAdd.Click += new System.EventHandler(this.btAdd_Click);
			// 
			// timer1
			// 
			this.timer1.Interval = 500;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// btnok
			// 
			this.btnOK1.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
			this.btnOK1.AutoSizeWithBackgroudImage = true;
			this.btnOK1.BorderColor = System.Drawing.SystemColors.ControlText;
			this.btnOK1.BorderSize = 1;
			this.btnOK1.DialogResult = System.Windows.Forms.DialogResult.None;
			this.btnOK1.DisabledBackgroundImage = null;
			this.btnOK1.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.btnOK1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btnOK1.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnOK1.GroupName = "";
			this.btnOK1.HightLightBackColor = System.Drawing.SystemColors.Control;
			this.btnOK1.HightLightBackgroundImage = null;
			this.btnOK1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnOK1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btnOK1.HightLightForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.btnOK1.Image = null;
			this.btnOK1.IsHightLight = false;
			this.btnOK1.IsLinearGradientBack = false;
			this.btnOK1.IsRoundCorner = false;
			this.btnOK1.LinearGradientFrontColor = System.Drawing.Color.White;
			this.btnOK1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			this.btnOK1.LinearGradientScale = 1F;
			this.btnOK1.Location = new System.Drawing.Point(212, 8);
			this.btnOK1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.btnOK1.MouseDownBackColor = System.Drawing.SystemColors.Control;
			this.btnOK1.MouseDownBackgroundImage = null;
            this.btnOK1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.btnOK1.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.btnOK1.MouseEnterBackgroundImage = null;
			this.btnOK1.Name = "btnOK1";
			this.btnOK1.Size = new System.Drawing.Size(80, 39);
			this.btnOK1.TabIndex = 3;
			this.btnOK1.Text = "确定(&O)";
			this.btnOK1.TextImagePadding = 0;
			this.btnOK1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.btnOK1.TextWrap = true;
			this.btnOK1.Title = "";
			this.btnOK1.TitleFont = new System.Drawing.Font("宋体", 9F);
			this.btnOK1.ToolTips = "";
			this.btnOK1.VKCode = ((short)(0));
			this.btnOK1.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btncancel
			// 
			this.BtnCancel1.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
			this.BtnCancel1.AutoSizeWithBackgroudImage = true;
			this.BtnCancel1.BorderColor = System.Drawing.SystemColors.ControlText;
			this.BtnCancel1.BorderSize = 1;
			this.BtnCancel1.DialogResult = System.Windows.Forms.DialogResult.None;
			this.BtnCancel1.DisabledBackgroundImage = null;
			this.BtnCancel1.DisabledForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            this.BtnCancel1.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.BtnCancel1.ForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.BtnCancel1.GroupName = "";
			this.BtnCancel1.HightLightBackColor = System.Drawing.SystemColors.Control;
			this.BtnCancel1.HightLightBackgroundImage = null;
			this.BtnCancel1.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.BtnCancel1.HightLightFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.BtnCancel1.HightLightForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
			this.BtnCancel1.Image = null;
			this.BtnCancel1.IsHightLight = false;
			this.BtnCancel1.IsLinearGradientBack = false;
			this.BtnCancel1.IsRoundCorner = false;
			this.BtnCancel1.LinearGradientFrontColor = System.Drawing.Color.White;
			this.BtnCancel1.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
			this.BtnCancel1.LinearGradientScale = 1F;
			this.BtnCancel1.Location = new System.Drawing.Point(317, 8);
			this.BtnCancel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.BtnCancel1.MouseDownBackColor = System.Drawing.SystemColors.Control;
			this.BtnCancel1.MouseDownBackgroundImage = null;
            this.BtnCancel1.MouseDownFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.BtnCancel1.MouseDownForeColor = System.Drawing.Color.FromArgb(33, 108, 175);
            this.BtnCancel1.MouseEnterBackgroundImage = null;
			this.BtnCancel1.Name = "BtnCancel1";
			this.BtnCancel1.Size = new System.Drawing.Size(80, 39);
			this.BtnCancel1.TabIndex = 23;
			this.BtnCancel1.Text = "取消(&C)";
			this.BtnCancel1.TextImagePadding = 0;
			this.BtnCancel1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
			this.BtnCancel1.TextWrap = true;
			this.BtnCancel1.Title = "";
			this.BtnCancel1.TitleFont = new System.Drawing.Font("宋体", 9F);
			this.BtnCancel1.ToolTips = "";
			this.BtnCancel1.VKCode = ((short)(0));
			this.BtnCancel1.Click += new System.EventHandler(this.btnCancel_Click);
			// 
            // cardScanner1
            // 
            this.cardScanner1.cardScannedEvent += new UFIDA.Retail.RetailReceipt.CardScanner.CardScannedHandler(this.cardScanner1_cardScannedEvent);
            this.cardScanner1.cardScanningEvent += new UFIDA.Retail.RetailReceipt.CardScanner.CardScanningHandler(this.cardScanner1_cardScanningEvent);
            // 
            // txtcashCode
            // 
            this.txtCashCode.AllowChars = "";
            this.txtCashCode.AllowSpace = false;
            this.txtCashCode.AutoCaptionWidth = false;
            this.txtCashCode.AutoTitleWidth = "False";
            this.txtCashCode.BackColor = System.Drawing.Color.Transparent;
            this.txtCashCode.BackText = "<--输入手机端易联付款码";
            this.txtCashCode.BorderColor = System.Drawing.Color.Silver;
            this.txtCashCode.Caption = "付 款 码:";
            this.txtCashCode.CaptionBackColor = System.Drawing.Color.Transparent;
           
            this.txtCashCode.CaptionFont = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtCashCode.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.txtCashCode.ColSpan = 1;
            this.txtCashCode.DenyChars = "";
            this.txtCashCode.EnableControl = "True";
            this.txtCashCode.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point,((byte)(134))); ;
            this.txtCashCode.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtCashCode.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtCashCode.InincludedSQL = "";
            this.txtCashCode.Location = new System.Drawing.Point(8, 15);
            this.txtCashCode.Name = "txtCashCode";
            this.txtCashCode.QueryValue = "";
            this.txtCashCode.Size = new System.Drawing.Size(490, 35);
            this.txtCashCode.TabIndex = 0;
            this.txtCashCode.TextDataType = "text";
            this.txtCashCode.TextImeMode = "NoControl";
            this.txtCashCode.TextMaxLen = "30";
            this.txtCashCode.ToolTips = "输入手机端易联付款码";
            this.txtCashCode.Validation = false;
            this.txtCashCode.Enter += new System.EventHandler(this.txtConsumerName_Enter);
            this.txtCashCode.Leave += new System.EventHandler(this.txtCashCode_Leave);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(452, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(224, 172);
            this.btnCancel.Visible = false;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(119, 172);
            this.btnOK.Visible = false;
            // 
            // treeView1
            // 
            this.treeView1.Location = new System.Drawing.Point(10, 14);
            this.treeView1.Name = "treeView1";
            treeNode2.Name = "节点0";
            treeNode2.Text = "示例会员";
            this.treeView1.Nodes.Add(treeNode2);
            this.treeView1.ShowLines = false;
            this.treeView1.ShowPlusMinus = false;
            this.treeView1.ShowRootLines = false;
            this.treeView1.Size = new System.Drawing.Size(112, 153);
            this.treeView1.TabIndex = 15;
            this.treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(treeView1_AfterSelect);
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.Color.White;
            this.label2.Location = new System.Drawing.Point(128, 14);
            this.label2.Name = "label2";
            this.label2.ReadOnly = true;
            this.label2.Size = new System.Drawing.Size(273, 153);
            this.label2.TabIndex = 17;
            this.label2.Text = "";
            this.groupBox1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.groupBox1.Controls.Add(this.label2);
            this.groupBox1.Controls.Add(this.treeView1);
            this.groupBox1.Location = new System.Drawing.Point(548, -2);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(365, 173);
            this.groupBox1.TabIndex = 18;
            this.groupBox1.TabStop = false;
            // 
            // utextinfo1
            // 
            this.uTextInfo1.AllowChars = "";
            this.uTextInfo1.AllowSpace = false;
            this.uTextInfo1.AutoCaptionWidth = false;
            this.uTextInfo1.AutoTitleWidth = "False";
            this.uTextInfo1.BackText = null;
            this.uTextInfo1.BorderColor = System.Drawing.Color.Silver;
            this.uTextInfo1.Caption = "标题";
            this.uTextInfo1.CaptionBackColor = System.Drawing.SystemColors.Control;
            
            this.uTextInfo1.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.uTextInfo1.CaptionForeColor = System.Drawing.SystemColors.ControlText;
            this.uTextInfo1.ColSpan = 1;
            this.uTextInfo1.DenyChars = "";
            this.uTextInfo1.EnableControl = "True";
            this.uTextInfo1.Font = new System.Drawing.Font("宋体", 10.5F);
            this.uTextInfo1.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.uTextInfo1.InincludedSQL = "";
            this.uTextInfo1.Location = new System.Drawing.Point(548, 55);
            this.uTextInfo1.Name = "uTextInfo1";
            this.uTextInfo1.QueryValue = "";
            this.uTextInfo1.Size = new System.Drawing.Size(300, 35);
            this.uTextInfo1.TabIndex = 8;
            this.uTextInfo1.TextDataType = "text";
            this.uTextInfo1.TextImeMode = "NoControl";
            this.uTextInfo1.TextMaxLen = "256";
            this.uTextInfo1.ToolTips = "标题";
            this.uTextInfo1.Validation = false;
            // 
            // frmVipCardCode
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(514, 305);
            this.ControlBox = false;
            this.Controls.Add(this.groupBox1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmVipCardCode";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "VIP卡";
            this.Deactivate += new System.EventHandler(this.frmVipCardCode_Deactivate);
            this.Load += new System.EventHandler(this.frmVipCardCode_Load);
            this.Shown += new System.EventHandler(this.frmVipCardCode_Shown);
            this.Activated += new System.EventHandler(this.frmVipCardCode_Activated);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmVipCardCode_FormClosed);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmVipCardCode_FormClosing);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmVipCardCode_KeyDown);
            this.Controls.SetChildIndex( this.BottomPanel, 0 );
            this.Controls.SetChildIndex( this.groupBox1, 0 );
            this.Controls.SetChildIndex( this.MainPanel, 0 );
            this.Controls.SetChildIndex( this.btnClose, 0 );
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.ResumeLayout(false);

		}
        #endregion
        #region VIP卡没有启用功能
        //设置会员卡禁用,检查VIP卡是否禁用
        private string IsOwnerStore(string vipCode)
        {
            // Counts members that own the given card code and belong to a store listed in
            // StoreDefine. It returns "是" when the count is above zero and "否" otherwise, and the
            // result is shown in the tree detail text.
            string strSql = "";
            int iCount = 0;
            // Single quotes in the card code are doubled so the value stays inside the SQL string
            // literal.
            strSql = string.Format(@"select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine  WITH(NOLOCK)) and fchrvipconsumerid in (select fchrvipconsumerid from dbo.VipCodeCollate  WITH(NOLOCK) where fchrvipcode='{0}')", (vipCode ?? "").Replace("'", "''"));
            // count(*) comes back as a boxed int, which the direct cast unboxes.
            iCount = (int)SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
            if (iCount > 0)
                return "是";
            else
                return "否";
        }
        //转义SQL字符串常量中的单引号
        private static string SqlText(string value)
        {
            // Doubles single quotes for use inside a SQL string literal and turns null into an
            // empty string, so callers never pass null into string.Format.
            return (value ?? "").Replace("'", "''");
        }
        /// <summary>
        /// Shows the details of the selected tree node. In online mode it also refreshes the
        /// member's point balance and the local point totals from the online service.
        /// </summary>
        private void treeView1_AfterSelect(object sender, System.Windows.Forms.TreeViewEventArgs e)
        {
            // The designer's sample node carries no Tag, so selecting it shows nothing.
            if (e.Node.Tag == null)
            {
                return;
            }
            // The detail text is built from resource format strings: card code, member name, apply
            // date, and whether the member belongs to this store.
            StringBuilder objStr = new StringBuilder();

            DataRow objRow = e.Node.Tag as DataRow;
            string strStoreName = "";

            objStr.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0141, objRow["fchrVipCode"].ToString());
			objStr.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0142, objRow["fnarconsumername"].ToString());
            // Selecting a node makes its member the current one, which the point queries below and
            // later checks rely on.
            strVipConsumerID = objRow["fchrvipconsumerid"].ToString();
			strStoreName = objRow["fdtmApplyTime"].ToString();
			// An empty apply date shows a fixed resource text instead of a formatted date.
			if (!strStoreName.Equals("") && strStoreName != null)
				objStr.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0143, Convert.ToDateTime(strStoreName).ToString(SysPara.FormatDate()));//修改为用创建日期显示申请日期。因为原来没有申请这个模块。把申请功能去掉。
			else
				objStr.Append(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0144);
            strStoreName = objRow["fchrVipCode"].ToString();
            objStr.AppendFormat(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0145, IsOwnerStore(strStoreName));
            
            label2.Text = objStr.ToString();
            // The online balance is looked up for the member who owns the code typed in the card
            // box, which need not be the node just selected.
            if (UFIDA.Retail.Business.Common.VIPOnlineOperater.IsVIPOnline())//查询联机积分
            {
                string msg = "";
                DataRow temp = objRow;
                strStoreName = @"SELECT TOP 1 VipConsumer.fchrvipconsumerid from VipConsumer WITH(NOLOCK) INNER JOIN VipCodeCollate WITH(NOLOCK)
                              ON  VipConsumer.fchrVipConsumerID = VipCodeCollate.fchrVipConsumerID 
                              WHERE VipCodeCollate.fchrVipCode='" + (txtVIPCard.ControlValue ?? "").Replace("'", "''") + "'";
                // Takes the first member whose card mapping matches the box text. Doubling the
                // quotes keeps the code inside its literal.
                object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strStoreName);

                // QueryPoint returns the balance and fills dtPoint with the server's point totals.
                // A result of -1, with msg set, signals failure.
                iBalance = VIPOnlineOperater.QueryPoint(obj.ToString(), ref msg, ref dtPoint);
                if (iBalance == -1)
                {
                    RetailMessageBox.ShowExclamation(msg);
                }
                else
                {
                    //修改点数为“联机点数+负积分充值+负积分退货+补充VIP会员卡的负积分”
                    //需要在xml里面添加负积分充值数据，积分充值后会更改表VipConsumer的fintTotal的值，以此判断是否有积分充值的数据客户资料
                    double lotSumPoint = 0;
                    double lotPointPay = 0;
                    double lotMinPoint = 0;
                    //查询出当前客户充值的积分，并更新本地客户资料
                    //查询出负积分的积分总和值
                    strStoreName = "";
                    // Three sums over this member's local receipts that match the filters shown:
                    // all point payments, positive current points, and negative current points.
                    strStoreName = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6", SqlText(strVipConsumerID));
                    lotPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strStoreName));

                    strStoreName = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint>0", SqlText(strVipConsumerID));
                    lotSumPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strStoreName));

                    strStoreName = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint<0", SqlText(strVipConsumerID));
                    lotMinPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strStoreName));
                    // The displayed balance is the online balance plus the three local sums. For
                    // example, 100 online, 20 positive, -5 negative and -10 paid gives 105.
                    txtIntegral.ControlValue = (iBalance + lotSumPoint + lotMinPoint + lotPointPay).ToString();
                    // Local totals are rewritten only when the server returned exactly one row
                    // with the seven expected columns.
                    if (dtPoint != null && dtPoint.Rows.Count == 1 && dtPoint.Columns.Count == 7)
                    {
                        temp = dtPoint.Rows[0];
                        // Every local total is first replaced with the server's figure, and the
                        // local sums are then added on top. The local balance thus becomes the
                        // online figures plus the matching local receipts: a server fintTotal of
                        // 100 with 20 positive local points ends at 120.
                        strStoreName = "SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'";
                        strStoreName = string.Format(strStoreName,
                            Tools.GetDblColumnValue(temp["fintMinusTotal"]).ToString(),
                            Tools.GetDblColumnValue(temp["fintReturnTotal"]).ToString(),
                            Tools.GetDblColumnValue(temp["flotInitialTotal"]).ToString(),
                            Tools.GetDblColumnValue(temp["fintTotal"]).ToString(),
                            Tools.GetDblColumnValue(temp["fintInitTotal"]).ToString(),
                            Tools.GetDblColumnValue(temp["fintPointPayTotal"]).ToString(),
                            SqlText(strVipConsumerID)
                            );

                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strStoreName);
                        strStoreName = string.Format("SET NOCOUNT OFF;UPDATE VipConsumer SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0},fintTotal=ISNULL(fintTotal,0)+{1},fintReturnTotal=ISNULL(fintReturnTotal,0)+{2} WHERE fchrvipconsumerid='{3}'",
                            lotPointPay, lotSumPoint, lotMinPoint, SqlText(strVipConsumerID));
                        SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strStoreName);
                    }
                }  
            }
        }


        #endregion
        /// <summary>
        /// Unregisters the form from the touch keyboard, pairing with the registration in the Shown
        /// handler.
        /// </summary>
        private void frmVipCardCode_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(Handle);
            }
        }
        private void frmVipCardCode_Shown(object sender, EventArgs e)
        {
            // On touch panels a numeric on-screen keyboard opens just below the form at its left
            // edge, and the form registers as its parent.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point point = this.Location;
                KeyboardControl.OpenKeyboard(point.X, this.Location.Y + this.Height, true, UFIDA.Retail.TouchKeys.InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.AddParentHandle(Handle);
            }
            this.Activate();
            // When the reader-mode parameter is set, the card box takes focus so that input
            // arrives there.
            if (Tools.GetBoolSysPara("VIPCardMode"))
            {
                //当VIPCardMode 设置为1取消会员卡号的输入焦点时。只有通过会员卡读卡器才能、进行会员操作。
                txtVIPCard.Focus();
            }

            //框体的文本的翻译
            ApplyUIText();
        }
        /// <summary>
        /// Re-runs CheckVipCode, then refuses to close until the card type, discount rate,
        /// add-point rule and card class are all known and the class still exists in VipCardClass.
        /// Each failure shows its own coded message and refocuses the card box.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            // Passing false makes OnLineVipPoint query the online balance again instead of reusing
            // dtPoint.
            bool t_blnOK = CheckVipCode(false);
            if (!t_blnOK)
            {
                // While the member tree has focus the fields are left as they are, so the user can
                // keep browsing. Otherwise the derived fields are cleared and the card text is
                // selected for retyping.
                if (!this.treeView1.Focused)
                {
                    this.txtIntegral.ControlValue = "";
                    this.txtConsumerName.ControlValue = "";
                    this.txtVIPCardClassName.ControlValue = "";
                    m_CheckVipCardCode = txtVIPCard.ControlValue;
                    this.txtVIPCard.Focus();
                    txtVIPCard.SelectText();
                }
                return;
            }
            string newVIPCardCode = txtVIPCard.ControlValue;
            m_CheckVipCardCode = txtVIPCard.ControlValue;
            // A settled card list, such as all the codes of a member, takes priority over whatever
            // the box currently shows.
            if (strCodeSelected != "")
                newVIPCardCode = strCodeSelected;
            if (VIPCardTypeID.Equals(""))
            {
                this.txtVIPCard.Focus();
                this.txtVIPCard.SelectText();
                ItemData.MessageBox("VIP折扣", "VIP0023");
                return;
            }
            if (string.IsNullOrEmpty(fdecvipdiscountrate))
            {
                this.txtVIPCard.Focus();
                this.txtVIPCard.SelectText();
                ItemData.MessageBox("VIP折扣", "VIP0022");
                return;
            }
            //会员增加积分规则验证
            if (string.IsNullOrEmpty(strAddPointRuleID))
            {
                this.txtVIPCard.Focus();
                this.txtVIPCard.SelectText();
                ItemData.MessageBox("VIP折扣", "VIP0024");
                return;
            }
            if (string.IsNullOrEmpty(strVIPCardClassID))
            {
                this.txtVIPCard.Focus();
                this.txtVIPCard.SelectText();
                ItemData.MessageBox("VIP折扣", "VIP0012");
                return;
            }
            // The class id can come from the online lookup, so its existence in the local
            // VipCardClass table is checked before the dialog closes.
            object obj = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, "SELECT 1 FROM VipCardClass WITH(NOLOCK) WHERE fchrVipCardClassID ='" + SqlText(strVIPCardClassID) + "'");
            if (obj == null || obj == DBNull.Value)
            {
                this.txtVIPCard.Focus();
                this.txtVIPCard.SelectText();
                ItemData.MessageBox("VIP折扣", "VIP0020");
                return;
            }
            // From here on the member counts as confirmed for later checks in this dialog.
            isChecked = true;
            // The result is one Data element whose attributes carry the member and payment-code
            // values. Values are inserted as they are, and numbers use the current culture's
            // ToString.
            StringBuilder strTag = new StringBuilder();
            strTag.Append(" <Data VipCardCode ='" + newVIPCardCode.ToString() + "'");
            strTag.Append("  VipConsumerID ='" + strVipConsumerID + "' ");
            strTag.Append("  VIPPointPayRuleID ='" + strVIPPointPayRuleID + "' ");
            strTag.Append("  VIPCardClassID ='" + strVIPCardClassID + "' ");
            strTag.Append("  VipDiscountLevelID ='" + VIPCardTypeID + "'");

            strTag.Append("  BirthdayYear ='" + strBirthYear + "'");
            strTag.Append("  BirthdayMonth ='" + strBirthMonth + "'");
            strTag.Append("  BirthdayDay ='" + strBirthDay + "'");
            //修正积分余额
            iBalance = Tools.GetDblColumnValue(txtIntegral.ControlValue);
            // The balance written out is read back from the points box, so it matches whatever the
            // last lookup displayed.
            strTag.Append("  VipNewPoint ='" + iBalance + "'");
            strTag.Append("  WechatID ='" + fintWechatID+ "'");
            strTag.Append("  OpenID ='" + fchrOpenID+ "'");
            //同步时如果手机是加密的所以加密一次
            int tempInt = 0;
            // A non-empty phone that does not parse as an int is treated as encrypted and is
            // decrypted. An 11-digit number exceeds the int range, so it also takes this path;
            // when decryption throws, the value is kept as it was.
            if (!string.IsNullOrEmpty(fchrVIPMobilePhone) && !int.TryParse(fchrVIPMobilePhone,out tempInt))
            {
                  try
                {
                    fchrVIPMobilePhone = DESCryptoServiceHelper.Decrypt(fchrVIPMobilePhone);
                }
                catch { }
            }
            strTag.Append("  VIPMobilePhone ='" + fchrVIPMobilePhone + "'");
            //当用会员卡支付时为了保存会员信息到数据库中，所以加个在会员信息中获得付款码。
            strTag.Append("  CashCode ='" + cashCode+"'");
            //在输入付款确金额时用于做校验。超过直接补录会员卡时所用。
            strTag.Append("  CashCodeTopGatheringMoney ='" + cashCodeTopGatheringMoney + "'");

            strTag.Append("  CashCodeBeforeMoney ='" + cashCodeBeforeMoney + "'");

            strTag.Append("  CashCodeBeforeDisMoney ='" + cashCodeBeforeDisMoney + "'");

            strTag.Append("  CashCodeMobilePhone ='" + cashCodeMobilePhone + "'");

            strTag.Append("  CashCodeMemo ='" + cashCodeMemo + "'");

            strTag.Append("></Data>");

            // The caller reads Tag together with blnOK after the dialog closes.
            this.Tag = strTag.ToString();
            blnOK = true;
            this.Close();
        }
        /// <summary>
        /// 取消按钮点击事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Cancel leaves Tag as Load left it and reports false.
            blnOK = false;
            this.Close();
        }

        /// <summary>
        /// Checks typed input against local records. A card-code query and a name, phone and
        /// certificate query are batched into one command, and the tables that come back are judged
        /// by the card rules or by MConsumerValidate.
        /// </summary>
        private bool VipValidate(string billDate)
        {
            // The name-box text is matched in both encrypted and plain form, because stored names,
            // phones and certificate codes may be held either way.
            string encryptStr = DESCryptoServiceHelper.Encrypt(this.txtConsumerName.ControlValue.Trim().Replace("'", "''"));
            string decryptStr = this.txtConsumerName.ControlValue.Trim().Replace("'", "''");
            string vipCode = this.txtVIPCard.ControlValue.Trim().Replace("'", "''");
            // With both boxes empty there is nothing to search, so the user is asked for input.
            if (vipCode.Equals("") && decryptStr.Equals(""))
            {
                ItemData.MessageBox("VIP折扣", "VIP0010");
                return false;
            }
            StringBuilder sb = new StringBuilder();
            // The card query comes first when present, so when both are given table 0 is the card
            // result and table 1 the person result.
            if (!vipCode.Equals(""))
            {

                sb.Append(" SELECT VipConsumer.fchrvipconsumerid, fchrVIPCardClassID,fdtmStartDate, ");
                sb.Append(" fdtmEndDate,fbitUse, fdtmStopDate FROM  VipCodeCollate WITH(NOLOCK) INNER JOIN VipConsumer WITH(NOLOCK) ON ");
                sb.Append(" VipCodeCollate.fchrvipconsumerid = VipConsumer.fchrvipconsumerid Where ");
                sb.AppendFormat(" fchrVipCode ='{0}'", vipCode);
                if (!string.IsNullOrEmpty(strVipConsumerID))
                {
                    sb.AppendFormat(" AND VipConsumer.fchrvipconsumerid ='{0}'", SqlText(strVipConsumerID));
                }

                sb.Append(";");
            }
            if (!decryptStr.Equals(""))
            {
                // When a member is already loaded, the OR block is bracketed and limited to that
                // member id. Otherwise any member matching one of the four columns is returned.
                if (string.IsNullOrEmpty(strVipConsumerID))
                {

                    sb.AppendFormat("select * from VipConsumer WITH(NOLOCK)  where fnarConsumerName='{0}' Or fnarConsumerName='{1}' "
                    , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarPhone='{0}' Or fnarPhone='{1}' "
                       , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarMobilePhone='{0}' Or fnarMobilePhone='{1}' "
                       , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarcertificatecode='{0}' Or fnarcertificatecode='{1}'; "
                       , encryptStr, decryptStr);
                }
                else
                {
                    sb.AppendFormat("select * from VipConsumer WITH(NOLOCK)  where (fnarConsumerName='{0}' Or fnarConsumerName='{1}' "
                    , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarPhone='{0}' Or fnarPhone='{1}' "
                       , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarMobilePhone='{0}' Or fnarMobilePhone='{1}' "
                       , encryptStr, decryptStr);
                    sb.AppendFormat(" Or fnarcertificatecode='{0}' Or fnarcertificatecode='{1}') AND fchrvipconsumerid='{2}'; "
                       , encryptStr, decryptStr, SqlText(strVipConsumerID));
                }
            }
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, sb.ToString());
            DataTable table = new DataTable();

            // Card only: no match counts as valid, a member without a card class is refused, and
            // otherwise the first row's card state and dates decide.
            if (!vipCode.Equals("") && decryptStr.Equals(""))
            {
                table = ds.Tables[0];
                if (table.Rows.Count == 0)
                {
                    return true;
                }

                string vipCardClsID = Tools.GetStringColumnValue(table.Rows[0]["fchrVIPCardClassID"]);
                if (vipCardClsID.Equals(""))
                {
                    ItemData.MessageBox("VIP折扣", "VIP0020");
                    return false;
                }
                bool r = this.VipCardValidate(table.Rows[0]);
                return r;

            }
            else if (vipCode.Equals("") && !decryptStr.Equals(""))
            {
                // Name only: no match counts as valid, and otherwise MConsumerValidate looks for
                // any usable card among the matched members.
                table = ds.Tables[0];
                if (table.Rows.Count == 0)
                {
                    return true;
                }
                return MConsumerValidate(table);
            }
            else if (!vipCode.Equals("") && !decryptStr.Equals(""))
            {
                // Both given: the card match wins when present, the person match is used only when
                // the card query found nothing, and two empty results are an error.
                DataTable table1 = ds.Tables[0];
                DataTable table2 = ds.Tables[1];
                if (table1.Rows.Count == 0 && table2.Rows.Count == 0)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0008");
                    return false;
                }
                if (table1.Rows.Count > 0)
                {
                    bool r = this.VipCardValidate(table1.Rows[0]);
                    return r;               
                }
                else if (table1.Rows.Count == 0 && table2.Rows.Count > 0)
                {                  
                    return MConsumerValidate(table2);
                }
            }
            return true;
        }

        /// <summary>
        /// Searches the matched members for one usable card. A member without a card class sets
        /// nullCardState, and a member with no card rows sets hasNoCardState and stops the search.
        /// Otherwise each of the member's cards goes through VipCardValidate until one passes.
        /// </summary>
        private bool MConsumerValidate(DataTable objTable)
        {
            bool nullCardState = false;
            bool hasNoCardState = false;
            string Msg = "";
            bool r = false;
            string strSql = "";
            for (int i = 0; i < objTable.Rows.Count; i++)
            {
                string vipCardClsID = Tools.GetStringColumnValue(objTable.Rows[i]["fchrVIPCardClassID"]);
                if (vipCardClsID.Equals(""))
                {
                    nullCardState = true;
                }
                else
                {
                    string vipConsumerID = Tools.GetStringColumnValue(objTable.Rows[i]["fchrVipConsumerId"]);
                    // Fetches every card mapped to this member; each row carries its own use flag
                    // and date range.
                    strSql = " select * from VipCodeCollate WITH(NOLOCK)  where fchrvipconsumerid='" + SqlText(vipConsumerID) + "';";
                    DataTable table1 = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql).Tables[0];
                    if (table1.Rows.Count == 0)
                    {
                        hasNoCardState = true;
                        break;
                    }
                    for (int ii = 0; ii < table1.Rows.Count; ii++)
                    {
                        r= VipCardValidate(table1.Rows[ii],ref Msg);
                        if (r)
                            break;
                    }
                    if (r) break;
                }
            }
            // On failure a missing card class takes precedence, giving VIP0008 and false. A member
            // with no cards shows VIP0016 but still returns true; otherwise the code of the last
            // failed card check is shown.
            if (!r)
            {
                if (nullCardState)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0008");
                    return false;
                }
                else if (hasNoCardState)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0016");
                    return true;
                }
                else
                {
                    if (!Msg.Equals("")) ItemData.MessageBox("VIP折扣", Msg);
                }
            }
            return r;
        }
        /// <summary>
        /// Checks one card row against the bill date and reports a failure as a message code
        /// instead of showing it. The failures are a disabled card, a start date after the bill
        /// date, and an end date on or before the bill date.
        /// </summary>
        private bool VipCardValidate(DataRow objRow,ref string ErrCode)
        {
            bool cardState = Tools.GetBoolColumnValue(objRow["fbitUse"].ToString());
            if (!cardState)
            {
                ErrCode = "VIP0017";
                return false;
            }
            //开始日期
            if (!objRow["fdtmStartDate"].ToString().Equals(""))
            {
                DateTime d = Tools.GetDateTime(objRow["fdtmStartDate"].ToString());
                // billDate.Split() keeps the part before the first whitespace, so a date-and-time
                // string is compared by its date alone.
                if (d > Tools.GetDateTime(billDate.Split()[0]))
                {
                    ErrCode = "VIP0018";
                    return false;
                }
            }
            //结束日期
            if (!objRow["fdtmEndDate"].ToString().Equals(""))
            {
                DateTime d = Tools.GetDateTime(objRow["fdtmEndDate"].ToString());
                // The comparison uses <=, so a card whose end date equals the bill date is already
                // expired.
                if (d <= Tools.GetDateTime(billDate.Split()[0]))
                {
                    ErrCode = "VIP0019";
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Runs the same checks as the overload above, but shows each failure to the user at once.
        /// </summary>
        private bool VipCardValidate(DataRow objRow)
        {
            bool cardState = Tools.GetBoolColumnValue(objRow["fbitUse"].ToString());
            //验证是不是已经停用
            if (!cardState)
            {
                ItemData.MessageBox("VIP折扣", "VIP0017");
                return false;
            }
            //开始日期
            if (!objRow["fdtmStartDate"].ToString().Equals(""))
            {
                DateTime d = Tools.GetDateTime(objRow["fdtmStartDate"].ToString());
                if (d > Tools.GetDateTime(billDate.Split()[0]))
                {
                    ItemData.MessageBox("VIP折扣", "VIP0018");
                    return false;
                }
            }
            //结束日期
            if (!objRow["fdtmEndDate"].ToString().Equals(""))
            {
                DateTime d = Tools.GetDateTime(objRow["fdtmEndDate"].ToString());
                if (d <= Tools.GetDateTime(billDate.Split()[0]))
                {
                    ItemData.MessageBox("VIP折扣", "VIP0019");
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 验证VIP卡号的效性
        /// </summary>
        /// <param name="isRefresh">是否强制刷新积分</param>
        /// <returns></returns>
        public bool CheckVipCode(bool isRefresh)
        {
            #region 易联付款码
            // Resolves a payment code first, when its box is visible and filled, through the
            // remote payment-code query. The customer phone it returns goes into the name box, so
            // the member search below runs on that phone.
            if (txtCashCode.Visible&& !string.IsNullOrEmpty(txtCashCode.ControlValue))
            {
                //调用易联查询付款码接口查询付款码对应的数据。
                string returnMsg = string.Empty;
                //校验是否有连接网络，连接网络查询付款码将付款码中的数据查询出来付款码的记录对应的会员卡上面。
                
                DataSet ds = InTerfaceCartSavingOperater.QueryGatheringCode(txtCashCode.ControlValue.Trim(), ref returnMsg);
                // Any message from the query counts as an error and stops the check.
                if (!string.IsNullOrEmpty(returnMsg) )
                {
                    RetailMessageBox.ShowExclamation("查询付款码出错：" + returnMsg);
                    return false;
                }
                else
                {
                    // A result with no rows means the code is unknown, and the check fails.
                    if (ds != null && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
                    {
                        try
                        {
                            DataRow dr = ds.Tables[0].Rows[0];
                            if (dr != null)
                            {
                                txtConsumerName.ControlValue = Tools.GetStringColumnValue(dr["fchrCustomerPhone"]);
                                //付款码金额、折让金额位数调整成种子账套的定义的位数。
                                cashCodeTopGatheringMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(dr["flotNoPasswordLimit"]).ToString(UFIDA.Retail.Common.SysPara.FormatMoney()));
                                // Each amount is formatted with the money format and parsed back,
                                // which rounds it to the configured decimals. With a format of
                                // 0.00, 12.346 becomes 12.35.
                                cashCodeBeforeMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(dr["flotAmount"]).ToString(UFIDA.Retail.Common.SysPara.FormatMoney()));
                                cashCodeBeforeDisMoney = Tools.GetDblColumnValue(Tools.GetDblColumnValue(dr["flotDisAmount"]).ToString(UFIDA.Retail.Common.SysPara.FormatMoney()));
                                cashCodeMobilePhone = Tools.GetStringColumnValue(dr["fchrCustomerPhone"]);
                                cashCodeMemo = Tools.GetStringColumnValue(dr["fchrMemo"]);
                                //会员消费用于记录基础信息。
                                cashCode = txtCashCode.ControlValue.Trim();
                                // The code moves into cashCode and the box is emptied, so the next
                                // check does not query the same code again.
                                txtCashCode.ControlValue = "";
                            }
                
                        }
                        catch (Exception ex)
                        {
                            RetailMessageBox.ShowExclamation("付款码解析返回值出错：" + ex.Message);
                            Logger.WriteLine("CheckVipCode.OprateAfterGatheringCode error:" + ex.ToString());
                            return false;
                        }
                    }
                    else
                    {
                        RetailMessageBox.ShowExclamation("付款码查询不到记录，请检查录入的付款码是否正确！");
                        return false;
                    }
                }
            }
            #endregion
            // The name text is prepared in encrypted and plain form for the search. The card box
            // keeps only its first comma-separated code, so A01,A02 searches for A01.
            string encryptStr = DESCryptoServiceHelper.Encrypt(this.txtConsumerName.ControlValue.Trim().Replace("'", "''"));
            string decryptStr = this.txtConsumerName.ControlValue.Trim().Replace("'", "''");

            string vipCode = this.txtVIPCard.ControlValue.Trim().Split(',')[0].Replace("'", "''");
            // There is nothing to search: no card, no name, no loaded member and no settled code.
            if (string.IsNullOrEmpty(vipCode) && string.IsNullOrEmpty(decryptStr) && string.IsNullOrEmpty(strVipConsumerID) && string.IsNullOrEmpty(strCodeSelected))
            {
                ItemData.MessageBox("VIP折扣", "VIP0010");
                return false;
            }

            // In online point mode a lost connection blocks the lookup unless offline sales are
            // allowed.
            if (UFIDA.Retail.Business.Common.VIPOnlineOperater.IsVIPOnline() && !UFIDA.Retail.Business.Common.VIPOnlineOperater.IsConnecttion() && !SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
            {
                RetailMessageBox.ShowExclamation(WSOnlineAgent.DisConnectMsg);
                return false;
            }
            //联机的时候修改内容对源代码没有任何的影响。通过新加的接口给联机那块的sql语句。
            StringBuilder strSQLBuilder = new StringBuilder();
            // A missing bill date defaults to the current time, and every date check below uses
            // it.
            if (billDate.Equals(""))
                billDate = DateTime.Now.ToString();
            // Without a known member, the search procedure matches on the bill date, both name
            // forms and the card code.
            if (string.IsNullOrEmpty(strVipConsumerID))
            {
                strSQLBuilder.AppendFormat(@" exec procQueryVipInfo @BillDate='{0}',@EncryptValue='{1}',@DecryptValue='{2}',@VipCode='{3}'"
                    ,SqlText(billDate),encryptStr,decryptStr,vipCode);
            }
            else
            {
                // With a known member the query reads that member directly, joined to card class
                // and card type. fchrVipCards is returned as fchrVipCode, flotPointBalance is the
                // sum of the six point totals, and fbitOneStore compares the member's store with
                // this store's id.
                strSQLBuilder.AppendFormat(@" DECLARE @StoreID AS UNIQUEIDENTIFIER
	                                   SELECT @StoreID = fchrStoreDefineID FROM StoreDefine WITH(NOLOCK)
                                       SELECT dbo.VIPCardClass.fchrVIPCardClassName, dbo.VipConsumer.fchrvipconsumerid, dbo.VipConsumer.fchrVIPCardClassID,
		                          dbo.VipConsumer.fnarconsumername, dbo.VipConsumer.fnarsex, dbo.VipConsumer.fdtmbirthday, dbo.VipConsumer.fnarcertificatetype,
		                          dbo.VipConsumer.fnarcertificatecode, dbo.VipConsumer.fnarphone, dbo.VipConsumer.fnarmobilephone, dbo.VipConsumer.fnaremail,
		                          dbo.VipConsumer.fnaraddress, dbo.VipConsumer.fnarpostalcode, dbo.VipConsumer.fbitExport, dbo.VipConsumer.fbitProvide,
		                          dbo.VipConsumer.fdtmDate, dbo.VipConsumer.fdtmApplyTime, dbo.VipConsumer.fchrEmployee, dbo.VipConsumer.fchrStoreid,
		                          dbo.VipConsumer.fchrVIPCusDefine1, dbo.VipConsumer.fchrVIPCusDefine2, dbo.VipConsumer.fchrVIPCusDefine3, dbo.VipConsumer.fchrVIPCusDefine4,
		                          dbo.VipConsumer.fchrVIPCusDefine5, dbo.VipConsumer.fchrVIPCusDefine6, dbo.VipConsumer.fchrVIPCusDefine7, dbo.VipConsumer.fchrVIPCusDefine8,
		                          dbo.VipConsumer.fchrVIPCusDefine9, dbo.VipConsumer.fchrVIPCusDefine10, dbo.VipConsumer.fchrVIPCusDefine11,
		                          dbo.VipConsumer.fchrVIPCusDefine12, dbo.VipConsumer.fchrVIPCusDefine13, dbo.VipConsumer.fchrVIPCusDefine14,
		                          dbo.VipConsumer.fchrVIPCusDefine15, dbo.VipConsumer.fchrVIPCusDefine16, dbo.VipConsumer.fchrVIPCusDefine17,
		                          dbo.VipConsumer.fchrVIPCusDefine18, dbo.VipConsumer.fchrVIPCusDefine19, dbo.VipConsumer.fchrVIPCusDefine20,
		                          dbo.VipConsumer.fchrVIPCusDefine21, dbo.VipConsumer.fchrVIPCusDefine22, dbo.VipConsumer.fchrVIPCusDefine23,
		                          dbo.VipConsumer.fchrVIPCusDefine24, dbo.VipConsumer.fchrVIPCusDefine25, dbo.VipConsumer.fchrVIPCusDefine26, 
                                          dbo.VipConsumer.fchrVIPCusDefine27, dbo.VipConsumer.fchrVIPCusDefine28, dbo.VipConsumer.fchrVIPCusDefine29,
		                          dbo.VipConsumer.fchrVIPCusDefine30, dbo.VipConsumer.fchrVIPCusDefine31, dbo.VipConsumer.fchrVIPCusDefine32,
		                          dbo.VipConsumer.fchrVIPCusDefine33, dbo.VipConsumer.fchrVIPCusDefine34, dbo.VipConsumer.fchrVIPCusDefine35,
		                          dbo.VipConsumer.fchrVIPCusDefine36, dbo.VipConsumer.fchrVIPCusDefine37, dbo.VipConsumer.fchrVIPCusDefine38,
		                          dbo.VipConsumer.fchrVIPCusDefine39, dbo.VipConsumer.fchrVIPCusDefine40, dbo.VipConsumer.fchrVIPCusDefine41,
		                          dbo.VipConsumer.fchrVIPCusDefine42, dbo.VipConsumer.fchrVIPCusDefine43, dbo.VipConsumer.fchrVIPCusDefine44, 
                                          dbo.VipConsumer.fchrVIPCusDefine45, dbo.VipConsumer.fchrVIPCusDefine46, dbo.VipConsumer.fchrVIPCusDefine47,
		                          dbo.VipConsumer.fchrVIPCusDefine48, dbo.VipConsumer.fchrVIPCusDefine49, dbo.VipConsumer.fchrVIPCusDefine50,
		                          dbo.VipConsumer.fchrVIPCusDefine51, dbo.VipConsumer.fchrVIPCusDefine52, dbo.VipConsumer.fchrVIPCusDefine53,
		                          dbo.VipConsumer.fchrVIPCusDefine54, dbo.VipConsumer.fchrVIPCusDefine55, dbo.VipConsumer.fchrVIPCusDefine56,
		                          dbo.VipConsumer.fchrVIPCusDefine57, dbo.VipConsumer.fchrVIPCusDefine58, dbo.VipConsumer.fchrVIPCusDefine59, 
                                          dbo.VipConsumer.fchrVIPCusDefine60,
                                          dbo.VipConsumer.fchrvipcards AS fchrVipCode,  --dbo.VipCodeCollate.fchrVipCode,
		                          --dbo.VipCodeCollate.fdtmEndDate, dbo.VipCodeCollate.fdtmStartDate, dbo.VipCodeCollate.fdtmStopDate,
		                         (IsNull(fintMinusTotal,0) +IsNull(VipConsumer.fintReturnTotal,0)+IsNull(flotInitialTotal,0)+IsNull(VipConsumer.fintTotal,0)+IsNull(fintInitTotal,0))+IsNull(fintPointPayTotal,0) as flotPointBalance,
		                          --dbo.VipCodeCollate.fbitUse, dbo.VipCodeCollate.fintLevels, 
                                          dbo.VIPCardClass.fchrVIPCardTypeID,
		                          dbo.vipcardtype.fdecvipdiscountrate, dbo.vipcardtype.fnarcardtypename,
                                          dbo.VipConsumer.fdtmEnd,dbo.VipConsumer.fdtmStop,dbo.VipConsumer.fbitNoUsed,dbo.VIPCardClass.fintCard,
                                          CASE WHEN ISNULL(fchrStoreID,'FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF') != @StoreID THEN '否' ELSE '是' END AS fbitOneStore,dbo.VipConsumer.fchrvipcards,
                                          dbo.VipConsumer.fintBirthdayYear,dbo.VipConsumer.fintBirthdayMonth,dbo.VipConsumer.fintBirthdayDay,dbo.VIPCardClass.fchrVIPPointPayRuleID,dbo.VIPCardClass.fchrAddPointRuleID,
                                          dbo.VipConsumer.fintWechatID,dbo.VipConsumer.fchrSource ,dbo.VipConsumer.fchrOpenID 
		                        FROM  dbo.VipConsumer 
                                          --LEFT JOIN dbo.VipCodeCollate ON dbo.VipConsumer.fchrvipconsumerid = dbo.VipCodeCollate.fchrvipconsumerid 
                                          INNER JOIN dbo.VIPCardClass ON dbo.VipConsumer.fchrVIPCardClassID = dbo.VIPCardClass.fchrVIPCardClassID 
                                          INNER JOIN dbo.vipcardtype ON dbo.VIPCardClass.fchrVIPCardTypeID = dbo.vipcardtype.fchrVipCardTypeID
                                   WHERE
		                          --fbitUse=1 AND cast('{0}' as datetime)  >=fdtmStartDate
		                          --AND  cast('{0}' as datetime) <= fdtmEndDate and 
                                          dbo.VipConsumer.fchrvipconsumerid='{1}' "
                    , SqlText(billDate), SqlText(strVipConsumerID));
                if (!string.IsNullOrEmpty(vipCode))
                {
                    // Commas are wrapped round both sides so that only a whole code matches.
                    // ',A12,A1,' LIKE '%,A1,%' matches, while ',A12,' does not.
                    strSQLBuilder.AppendFormat(" and ','+dbo.VipConsumer.fchrVipCards+',' LIKE '%,{0},%'", vipCode);
                }
                // Oldest application first, so row 0 is the earliest member when several match.
                strSQLBuilder.Append("  ORDER BY fdtmApplyTime ASC ");
            }
            try
            {
                objDs = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQLBuilder.ToString());
                DataTable table = objDs.Tables[0];
                // Until a code is settled, the first row holding several comma-separated codes is
                // split into one row per code. A1,A2,A3 becomes three rows with fchrVipCode A1, A2
                // and A3, which sends the check to the multi-row branch.
                if (table != null && string.IsNullOrEmpty(strCodeSelected))
                {
                    foreach (DataRow row in table.Rows)
                    {
                        if (Tools.GetStringColumnValue(row["fchrVipCards"]).IndexOf(',') != -1)
                        {
                            string[] strVipCards = Tools.GetStringColumnValue(row["fchrVipCards"]).Split(',');
                            row["fchrVipCode"] = strVipCards[0];
                            for (int i = 1; i < strVipCards.Length; i++)
                            {
                                DataRow dr = table.NewRow();
                                dr.ItemArray = row.ItemArray;
                                dr["fchrVipCode"] = strVipCards[i];
                                table.Rows.Add(dr);
                            }
                            // Only the first multi-code row is split; the loop stops once rows
                            // have been added to the collection it is enumerating.
                            break;
                        }
                    }
                    // AcceptChanges marks the edited and added rows as unchanged.
                    table.AcceptChanges();
                }                
                // Exactly one local match: check it, copy it into the fields, refresh the points
                // and fill the boxes.
                if (table.Rows.Count == 1)
                {
                    // The local result replaces any online member info left over from an earlier
                    // lookup.
                    VipOperate.VipOnLine = false;
                    VipOperate.dsVipInfo = new DataSet();
                    // A member flagged as no longer used is refused with VIP0027.
                    bool isNoUse = Tools.GetBoolColumnValue(table.Rows[0]["fbitNoUsed"]);
                    DateTime endDate = DateTime.MaxValue;
                    if (isNoUse)//停用
                    {
                        ItemData.MessageBox("VIP折扣", "VIP0027");
                        return false;
                    }
                    else
                    {
                        // An end date before the bill date means the card has expired (VIP0028);
                        // an end date equal to the bill date still passes.
                        if (Tools.GetStringColumnValue(table.Rows[0]["fdtmEnd"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(table.Rows[0]["fdtmEnd"]), out endDate);
                            if (endDate.Date < DateTime.Parse(billDate).Date)//已超过有效期
                            {
                                ItemData.MessageBox("VIP折扣", "VIP0028");
                                return false;
                            }
                        }
                        if (Tools.GetStringColumnValue(table.Rows[0]["fdtmStop"]).Length > 0)
                        {
                            DateTime.TryParse(Tools.GetStringColumnValue(table.Rows[0]["fdtmStop"]), out endDate);
                            // A stop date on or after the bill date counts as stopped and also
                            // gives VIP0027.
                            if (endDate.Date >= DateTime.Parse(billDate).Date)//已停用
                            {
                                ItemData.MessageBox("VIP折扣", "VIP0027");
                                return false;
                            }
                        }
                    }
                    // The member's rule ids, birthday parts, discount rate, contact values and
                    // source are copied for btnOK_Click and CheckNeedCard.
                    strVIPPointPayRuleID = table.Rows[0]["fchrVIPPointPayRuleID"].ToString();
                    strVIPCardClassID = table.Rows[0]["fchrVIPCardClassID"].ToString();
                    strBirthYear = table.Rows[0]["fintBirthdayYear"].ToString();
                    strBirthMonth = table.Rows[0]["fintBirthdayMonth"].ToString();
                    strBirthDay = table.Rows[0]["fintBirthdayDay"].ToString();
                    fdecvipdiscountrate = table.Rows[0]["fdecvipdiscountrate"].ToString();
                    strAddPointRuleID = table.Rows[0]["fchrAddPointRuleID"].ToString();
                    strVipConsumerID = table.Rows[0]["fchrvipconsumerid"].ToString();
                    fintWechatID = table.Rows[0]["fintWechatID"].ToString();
                    fchrVIPMobilePhone = table.Rows[0]["fnarmobilephone"].ToString();
                    fchrOpenID = table.Rows[0]["fchrOpenID"].ToString();
                    fchrSource = table.Rows[0]["fchrSource"].ToString();
                    // The stored point balance is shown first, and OnLineVipPoint may replace it
                    // with the online figure.
                    txtIntegral.ControlValue = Tools.GetDblColumnValue(table.Rows[0]["flotPointBalance"]).ToString();
                    string msg = "";
                    bool isConnect = true;
                    //联机时查询联机积分,更新资料卡积分
                    isConnect=OnLineVipPoint(isRefresh, table.Rows[0]["fchrvipconsumerid"].ToString(), ref msg);
                    // OnLineVipPoint returns false only when it catches an exception. An online
                    // point error that it handles itself therefore does not stop the check.
                    if (!string.IsNullOrEmpty(msg)&&!isConnect)
                    {
                        RetailMessageBox.ShowExclamation(msg);
                        return false;
                    }

                    // Until a code is settled, the card box is filled with all of the member's
                    // codes, and that list becomes the settled value.
                    if (string.IsNullOrEmpty(strCodeSelected))
                    {
                        txtVIPCard.TextBox.Text = table.Rows[0]["fchrVipCards"].ToString();
                        strCodeSelected = txtVIPCard.ControlValue.Trim();
                    }
                    txtConsumerName.TextBox.Text = table.Rows[0]["fnarconsumername"].ToString();
                    VIPCardTypeID = table.Rows[0]["fchrVIPCardTypeID"].ToString();
                    this.txtVIPCardClassName.ControlValue = Tools.GetStringColumnValue(table.Rows[0]["fchrVIPCardClassName"]);
                    // The tree is kept in step only while the form is at double width. The node
                    // for this code is selected if it exists; otherwise the tree is rebuilt with
                    // this single row.
                    if (this.Width.Equals(formWidth * 2))
                    {
                        TreeNode tNode = new TreeNode();
                        string vipCodeCurr = string.Format("{0}", table.Rows[0]["fchrVipCode"]);
                        bool recordIsExit = false;
                        for (int i = 0; i < treeView1.Nodes.Count; i++)
                        {
                            DataRow drCurrent = treeView1.Nodes[i].Tag as DataRow;
                            if (vipCodeCurr.Equals(drCurrent["fchrVipCode"].ToString()))
                            {
                                treeView1.SelectedNode = treeView1.Nodes[i];
                                recordIsExit = true;
                                break;
                            }
                        }
                        if (!recordIsExit)
                        {
                            treeView1.Nodes.Clear();
                            tNode = new TreeNode();
                            tNode.Tag = table.Rows[0];
                            tNode.Text = string.Format("{0}", table.Rows[0]["fchrVipCode"]);
                            treeView1.Nodes.Add(tNode);
                            treeView1.SelectedNode = treeView1.Nodes[0];
                        }
                    }
                    needCard= Tools.GetBoolColumnValue(table.Rows[0]["fintCard"]);
                    // The member id is set again after the boxes were written, so it holds even if
                    // writing them fired the reset handlers.
                    strVipConsumerID = table.Rows[0]["fchrvipconsumerid"].ToString();
                    // The check ends with the card-required rule.
                    return CheckNeedCard;
                }
                else if (table.Rows.Count == 0)
                {
                    // No local match: decide whether to search online. result starts as No, and
                    // only Yes leads to the online query.
                    DialogResult result = DialogResult.No;
                    if (!Tools.GetBoolColumnValue("UEServer"))//没有连接服务器
                    {
                        // With online points switched off, the card is simply unknown (VIP0015).
                        if (!Tools.GetBoolSysPara("VipPointOnLine"))
                        {
                            result = ItemData.MessageBox("VIP折扣", "VIP0015");
                            return false;
                        }
                        else
                        {
                            #region VIPOnline
                            // A member not yet confirmed is always searched online. A confirmed
                            // one is not searched while the service is disconnected and offline
                            // sales are allowed; that Cancel result returns false.
                            if (!isChecked)
                            {
                                result = DialogResult.Yes;
                            }
                            else
                            {
                                if (!UFIDA.Retail.Business.Common.VIPOnlineOperater.IsConnecttion() && SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))
                                {
                                    result = DialogResult.Cancel;
                                }
                                else
                                {
                                    result = DialogResult.Yes;
                                }
                            }
                            #endregion
                        }
                    }
                    else
                    {
                        result = DialogResult.Yes;
                    }
                    if (DialogResult.Yes == result)
                    {
                        #region VIPOnline
                        // Shows a wait cursor during the remote call. It is restored before the
                        // selection dialog opens and at the end of the success path.
                        CursorHelper.SetCursorWaiting();
                        DataSet ds = new DataSet();
                        string msg = "";

                        // The online query takes the plain name text, the full card box text and
                        // the known member id, and fills ds.
                        int result1 = UFIDA.Retail.Business.Common.VIPOnlineOperater.QueryVIPConsumer(decryptStr, txtVIPCard.ControlValue, strVipConsumerID, ref msg, ref ds);
                        // An exception result that comes with a message stops the check.
                        if (result1 == (int)Enum_VipVerify.Exception)
                        {
                            if (!string.IsNullOrEmpty(msg))
                            {
                                RetailMessageBox.ShowExclamation(msg);
                                return false;
                            }
                        }
                        else
                        {
                            // A single online match gets the same refusal checks as a local one.
                            // Its fields are then copied, and a copy of its table is stored in
                            // VipOperate.dsVipInfo.
                            if (ds.Tables[0].Rows.Count == 1)
                            {
                                bool isNoUse = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0]["fbitNoUsed"]);
                                DateTime endDate = DateTime.MaxValue;
                                if (isNoUse)//停用
                                {
                                    ItemData.MessageBox("VIP折扣", "VIP0027");
                                    return false;
                                }
                                else
                                {
                                    if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]).Length > 0)
                                    {
                                        DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmEnd"]), out endDate);
                                        if (endDate.Date < DateTime.Parse(billDate).Date)//已超过有效期
                                        {
                                            ItemData.MessageBox("VIP折扣", "VIP0028");
                                            return false;
                                        }
                                    }
                                    if (Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]).Length > 0)
                                    {
                                        DateTime.TryParse(Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fdtmStop"]), out endDate);
                                        if (endDate.Date >= DateTime.Parse(billDate).Date)//已停用
                                        {
                                            ItemData.MessageBox("VIP折扣", "VIP0027");
                                            return false;
                                        }
                                    }
                                }

                                strVIPPointPayRuleID = ds.Tables[0].Rows[0]["fchrVIPPointPayRuleID"].ToString();
                                strVIPCardClassID = ds.Tables[0].Rows[0]["fchrVIPCardClassID"].ToString();
                                strBirthYear = ds.Tables[0].Rows[0]["fintBirthdayYear"].ToString();
                                strBirthMonth = ds.Tables[0].Rows[0]["fintBirthdayMonth"].ToString();
                                strBirthDay = ds.Tables[0].Rows[0]["fintBirthdayDay"].ToString();
                                fdecvipdiscountrate = ds.Tables[0].Rows[0]["fdecvipdiscountrate"].ToString();
                                strAddPointRuleID = ds.Tables[0].Rows[0]["fchrAddPointRuleID"].ToString();
                                fchrSource = ds.Tables[0].Rows[0]["fchrSource"].ToString();
                                if (ds.Tables[0].Columns.Contains("fintWechatID"))
                                {
                                    fintWechatID = ds.Tables[0].Rows[0]["fintWechatID"].ToString();
                                }
                                if (ds.Tables[0].Columns.Contains("fchrOpenID"))
                                {
                                    fchrOpenID = ds.Tables[0].Rows[0]["fchrOpenID"].ToString();
                                }
                                if (ds.Tables[0].Columns.Contains("fnarmobilephone"))
                                {
                                    fchrVIPMobilePhone = ds.Tables[0].Rows[0]["fnarmobilephone"].ToString();
                                }
                                txtIntegral.ControlValue = Tools.GetDblColumnValue(ds.Tables[0].Rows[0]["flotPointBalance"]).ToString();

                                // The card box is replaced by the member's code list only when its
                                // current text is not one of those codes. A2 checked against A1,A2
                                // keeps A2.
                                if (("," + Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVipCards"]) + ",").IndexOf("," + txtVIPCard.TextBox.Text + ",") == -1)
                                {
                                    txtVIPCard.TextBox.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVipCards"]);
                                    strCodeSelected = txtVIPCard.ControlValue.Trim();
                                }
                                txtConsumerName.TextBox.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fnarconsumername"]);
                                VIPCardTypeID = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardTypeID"]);
                                this.txtVIPCardClassName.ControlValue = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardClassName"]);
                                strVipConsumerID = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrvipconsumerid"]);
                                needCard= Tools.GetBoolColumnValue(ds.Tables[0].Rows[0]["fintCard"]);
                                VipOperate.dsVipInfo.Tables.Clear();
                                VipOperate.dsVipInfo.Tables.Add(ds.Tables[0].Copy());//填充完客户信息后，把查出来的客户信息保存

                            }
                            // Several online matches go to the selection dialog when no member is
                            // loaded or isVipFromOwe is set.
                            if (ds.Tables[0].Rows.Count > 1)
                            {
                                if (string.IsNullOrEmpty(strVipConsumerID) || isVipFromOwe)
                                {
                                    CursorHelper.RestoreCursor();
                                    return SelectVipConsumer(ds.Tables[0]) && CheckNeedCard;
                                }
                            }
                        }
                        #endregion
                        CursorHelper.RestoreCursor();
                        // When nothing above has returned, row 0 of the online result is copied
                        // into the fields again. The result is marked as online, and the
                        // card-required rule decides.
                        strVIPPointPayRuleID = ds.Tables[0].Rows[0]["fchrVIPPointPayRuleID"].ToString();
                        strVIPCardClassID = ds.Tables[0].Rows[0]["fchrVIPCardClassID"].ToString();
                        strBirthYear = ds.Tables[0].Rows[0]["fintBirthdayYear"].ToString();
                        strBirthMonth = ds.Tables[0].Rows[0]["fintBirthdayMonth"].ToString();
                        strBirthDay = ds.Tables[0].Rows[0]["fintBirthdayDay"].ToString();
                        fdecvipdiscountrate = ds.Tables[0].Rows[0]["fdecvipdiscountrate"].ToString();
                        strAddPointRuleID = ds.Tables[0].Rows[0]["fchrAddPointRuleID"].ToString();
                        fchrSource = ds.Tables[0].Rows[0]["fchrSource"].ToString();
                        if (ds.Tables[0].Columns.Contains("fintWechatID"))
                        {
                            fintWechatID = ds.Tables[0].Rows[0]["fintWechatID"].ToString();
                        }
                        if (ds.Tables[0].Columns.Contains("fchrOpenID"))
                        {
                            fchrOpenID = ds.Tables[0].Rows[0]["fchrOpenID"].ToString();
                        }
                        if (ds.Tables[0].Columns.Contains("fnarmobilephone"))
                        {
                            fchrVIPMobilePhone = ds.Tables[0].Rows[0]["fnarmobilephone"].ToString();
                        }
                        txtIntegral.ControlValue = Tools.GetDblColumnValue(ds.Tables[0].Rows[0]["flotPointBalance"]).ToString();

                        if (("," + Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVipCards"]) + ",").IndexOf("," + txtVIPCard.TextBox.Text + ",") == -1)
                        {
                            txtVIPCard.TextBox.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVipCards"]);
                            strCodeSelected = txtVIPCard.ControlValue.Trim();
                        }
                        txtConsumerName.TextBox.Text = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fnarconsumername"]);
                        VIPCardTypeID = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardTypeID"]);
                        this.txtVIPCardClassName.ControlValue = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrVIPCardClassName"]);
                        strVipConsumerID = Tools.GetStringColumnValue(ds.Tables[0].Rows[0]["fchrvipconsumerid"]);
                        needCard = Tools.GetBoolColumnValue(ds.Tables[0].Rows[0]["fintCard"]);
                        VipOperate.VipOnLine = true;

                        CursorHelper.RestoreCursor();
                        return CheckNeedCard;
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (table.Rows.Count > 1)
                {
                    // Several local matches: when no member is loaded, or when isVipFromOwe is
                    // set, the user picks one and its points are refreshed online.
                    if(string.IsNullOrEmpty(strVipConsumerID) || isVipFromOwe)
                    {
                        VipOperate.VipOnLine = false;
                        VipOperate.dsVipInfo = new DataSet();
                        // The choice and the card-required rule are evaluated before the point
                        // refresh, which uses the member id the dialog has just set.
                        bool fromConusmerCode = SelectVipConsumer(objDs.Tables[0]) && CheckNeedCard;
                        string msg = "";
                        bool isConnect = true;
                        //联机时查询联机积分,更新资料卡积分
                        isConnect = OnLineVipPoint(isRefresh, strVipConsumerID, ref msg);
                        // A point-refresh failure that comes with a message turns a successful
                        // choice into false.
                        if (!string.IsNullOrEmpty(msg) && !isConnect)
                        {
                            RetailMessageBox.ShowExclamation(msg);
                            fromConusmerCode= false;
                        }
                        return fromConusmerCode;
                    }
                    // With a member already loaded, the first row is taken without asking, and the
                    // card-required rule is not applied on this path.
                    VipOperate.VipOnLine = false;
                    VipOperate.dsVipInfo = new DataSet();
                    strVIPPointPayRuleID = table.Rows[0]["fchrVIPPointPayRuleID"].ToString();
                    strVIPCardClassID = table.Rows[0]["fchrVIPCardClassID"].ToString();
                    strBirthYear = table.Rows[0]["fintBirthdayYear"].ToString();
                    strBirthMonth = table.Rows[0]["fintBirthdayMonth"].ToString();
                    strBirthDay = table.Rows[0]["fintBirthdayDay"].ToString();
                    fdecvipdiscountrate = table.Rows[0]["fdecvipdiscountrate"].ToString();
                    strAddPointRuleID = table.Rows[0]["fchrAddPointRuleID"].ToString();
                    fintWechatID = table.Rows[0]["fintWechatID"].ToString();
                    fchrVIPMobilePhone = table.Rows[0]["fnarmobilephone"].ToString();
                    fchrOpenID = table.Rows[0]["fchrOpenID"].ToString();
                    fchrSource = table.Rows[0]["fchrSource"].ToString();

                    // The stored balance is shown only when no online balance is held, so a
                    // nonzero iBalance leaves the displayed figure alone.
                    if (iBalance == 0)
                    {
                        txtIntegral.ControlValue = Tools.GetDblColumnValue(table.Rows[0]["flotPointBalance"]).ToString();
                    }
                    // The name and card boxes are rewritten only when the box text is not among
                    // this row's codes.
                    if (("," + Tools.GetStringColumnValue(table.Rows[0]["fchrVipCards"]) + ",").IndexOf("," + txtVIPCard.TextBox.Text + ",") == -1)
                    {
                        this.txtConsumerName.TextBox.Text = Tools.GetStringColumnValue(table.Rows[0]["fnarconsumername"]);
                        txtVIPCard.TextBox.Text = Tools.GetStringColumnValue(table.Rows[0]["fchrVipCards"]);
                        strCodeSelected = txtVIPCard.ControlValue.Trim();
                    }
                    VIPCardTypeID = Tools.GetStringColumnValue(table.Rows[0]["fchrVIPCardTypeID"]);
                    this.txtVIPCardClassName.ControlValue = Tools.GetStringColumnValue(table.Rows[0]["fchrVIPCardClassName"]);
                    strVipConsumerID = Tools.GetStringColumnValue(table.Rows[0]["fchrvipconsumerid"]);
                    needCard = Tools.GetBoolColumnValue(table.Rows[0]["fintCard"]);
                    return true;
                }
                else
                {
                    return true;
                }
            }
            catch(Exception ex)
            {
                // Any exception is logged, and the check fails.
                Logger.WriteLine("frmVipCardCode.CheckVipCode异常"+ex);
            }
            return false;
        }

        /// <summary>
        /// 联机查询积分
        /// </summary>
        /// <param name="isRefresh">是否强制刷新积分:是，则强制刷新联机积分；否，则查询未连接服务器时的上一次积分状态</param>
        private bool OnLineVipPoint(bool isRefresh,string vipConsumerID,ref string msg)
        {
            // Refreshes a member's points from the online service. It returns false only when an
            // exception is caught, with msg holding its text; an empty id, or a mode that is not
            // online, returns true without doing anything.
            try
            {
                if (string.IsNullOrEmpty(vipConsumerID))
                {
                    msg = "";
                    return true;
                }
                if (UFIDA.Retail.Business.Common.VIPOnlineOperater.IsVIPOnline())//查询联机积分
                {
                    // With isRefresh false the service is queried again. With true, dtPoint from
                    // the last query is reused and only the local totals are rewritten.
                    if (!isRefresh)
                    {
                        // The old detail and balance are cleared so that a failed query leaves no
                        // figures from an earlier member.
                        dtPoint.Clear();
                        iBalance = 0;
                        iBalance = UFIDA.Retail.Business.Common.VIPOnlineOperater.QueryPoint(vipConsumerID, ref msg, ref dtPoint);
                        // On a failed query, with offline sales not allowed, the member's local
                        // points are reset through ResetVipPoint. The method still returns true.
                        if (iBalance == (int)Enum_VipVerify.Exception)
                        {
                            if (!SysPara.GetBoolean("VipAllowSaleOffLineWhenPointOnLine"))//不允许非联机时消费积分
                            {
                                UFIDA.Retail.Business.Common.VIPOnlineOperater.ResetVipPoint(vipConsumerID);
                            }
                        }
                        else
                        {
                            // Local receipts that match the filters are summed the same way as in
                            // the tree handler and added to the online balance for display.
                            double lotSumPoint = 0;
                            double lotPointPay = 0;
                            double lotMinPoint = 0;
                            //查询出当前客户充值的积分，并更新本地客户资料
                            //查询出负积分的积分总和值
                            string strSql = "";
                            strSql = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6", SqlText(vipConsumerID));
                            lotPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));

                            strSql = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint>0", SqlText(vipConsumerID));
                            lotSumPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));

                            strSql = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint<0", SqlText(vipConsumerID));
                            lotMinPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql));
                            txtIntegral.ControlValue = (iBalance + lotSumPoint + lotMinPoint + lotPointPay).ToString();
                            // The totals are overwritten from the server's single row and then
                            // increased by the local sums. The first UPDATE keys on the field
                            // strVipConsumerID and the second on the parameter; callers pass
                            // matching values.
                            if (dtPoint != null && dtPoint.Rows.Count == 1 && dtPoint.Columns.Count == 7)
                            {
                                DataRow temp = dtPoint.Rows[0];
                                strSql = "SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'";
                                strSql = string.Format(strSql,
                                    Tools.GetDblColumnValue(temp["fintMinusTotal"]).ToString(),
                                    Tools.GetDblColumnValue(temp["fintReturnTotal"]).ToString(),
                                    Tools.GetDblColumnValue(temp["flotInitialTotal"]).ToString(),
                                    Tools.GetDblColumnValue(temp["fintTotal"]).ToString(),
                                    Tools.GetDblColumnValue(temp["fintInitTotal"]).ToString(),
                                    Tools.GetDblColumnValue(temp["fintPointPayTotal"]).ToString(),
                                    SqlText(strVipConsumerID)
                                    );

                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                                strSql = string.Format("SET NOCOUNT OFF;UPDATE VipConsumer SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0},fintTotal=ISNULL(fintTotal,0)+{1},fintReturnTotal=ISNULL(fintReturnTotal,0)+{2} WHERE fchrvipconsumerid='{3}'",
                                    lotPointPay, lotSumPoint, lotMinPoint, SqlText(vipConsumerID));
                                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);
                            }
                        }
                    }
                    else
                    {
                        // Refresh path: there is no new online query and no change to the
                        // displayed balance. The local totals are rebuilt from the kept dtPoint
                        // and the current local sums.
                        if (dtPoint != null && dtPoint.Rows.Count == 1 && dtPoint.Columns.Count == 7)
                        {
                            DataRow temp = dtPoint.Rows[0];
                            string strSql = "SET NOCOUNT OFF;UPDATE VipConsumer SET fintMinusTotal={0},fintReturnTotal={1},flotInitialTotal={2},fintTotal={3},fintInitTotal={4},fintPointPayTotal={5} WHERE fchrVipConsumerID='{6}'";
                            strSql = string.Format(strSql,
                                Tools.GetDblColumnValue(temp["fintMinusTotal"]).ToString(),
                                Tools.GetDblColumnValue(temp["fintReturnTotal"]).ToString(),
                                Tools.GetDblColumnValue(temp["flotInitialTotal"]).ToString(),
                                Tools.GetDblColumnValue(temp["fintTotal"]).ToString(),
                                Tools.GetDblColumnValue(temp["fintInitTotal"]).ToString(),
                                Tools.GetDblColumnValue(temp["fintPointPayTotal"]).ToString(),
                                SqlText(strVipConsumerID)
                                );

                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql);

                            double lotSumPoint = 0;
                            double lotPointPay = 0;
                            double lotMinPoint = 0;
                            //查询出当前客户充值的积分，并更新本地客户资料
                            //查询出负积分的积分总和值
                            string strSql1 = "";
                            strSql1 = string.Format("SELECT isnull(sum(isnull(flotPointPay,0)),0) AS SumPointPay FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6", SqlText(vipConsumerID));
                            lotPointPay = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql1));

                            strSql1 = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint>0", SqlText(vipConsumerID));
                            lotSumPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql1));

                            strSql1 = string.Format("SELECT isnull(sum(isnull(flotCurrentPoint,0)),0) AS SumCurrentPoint FROM RetailVouch with(nolock) WHERE fbitExport = 0 AND fbitCalcVIP = 0 AND fchrVipConsumerID ='{0}' AND ftinPayment=2 AND fintPresellState!=6 AND flotCurrentPoint<0", SqlText(vipConsumerID));
                            lotMinPoint = Convert.ToDouble(SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql1));
                            //修改点数为“联机点数+负积分充值+负积分退货+补充VIP会员卡的负积分”
                            //需要在xml里面添加负积分充值数据，积分充值后会更改表VipConsumer的fintTotal的值，以此判断是否有积分充值的数据客户资料
                            strSql1 = string.Format("SET NOCOUNT OFF;UPDATE VipConsumer SET fintPointPayTotal=ISNULL(fintPointPayTotal,0)+{0},fintTotal=ISNULL(fintTotal,0)+{1},fintReturnTotal=ISNULL(fintReturnTotal,0)+{2} WHERE fchrvipconsumerid='{3}'",
                                lotPointPay, lotSumPoint, lotMinPoint, SqlText(vipConsumerID));
                            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSql1);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception text goes back through msg, and CheckVipCode shows it when false
                // is returned.
                msg = ex.Message;
                Logger.WriteLine(ex.ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Lets the user pick among several members through frmSelectVip and copies the chosen row
        /// into the fields. It returns false when the dialog is cancelled, or when the dialog is
        /// not shown and nothing was chosen.
        /// </summary>
        private bool SelectVipConsumer(DataTable table)
        {
            frmSelectVip tempForm = new frmSelectVip(table, DateTime.Parse(billDate));
            // Passing the typed code lets the selection form pick a row by itself.
            tempForm.VipCode = txtVIPCard.ControlValue.Trim();
            // NeedShow decides whether the user must be asked. When it is false the form may
            // already have chosen, and the else branch reads that choice.
            if (tempForm.NeedShow())
            {
                DialogResult iReturn = tempForm.ShowDialog(this);//显示会员选择的窗口，并等待窗口关闭的结果
                if (iReturn == DialogResult.OK)
                {
                    // iSelectedIndex indexes the table passed in, so that table must not be
                    // re-sorted or filtered between creating the form and reading the choice.
                    strVipIDSelected = tempForm.VipConsumerID;
                    strVIPPointPayRuleID = table.Rows[tempForm.iSelectedIndex]["fchrVIPPointPayRuleID"].ToString();
                    strVIPCardClassID = table.Rows[tempForm.iSelectedIndex]["fchrVIPCardClassID"].ToString();
                    strBirthYear = table.Rows[tempForm.iSelectedIndex]["fintBirthdayYear"].ToString();
                    strBirthMonth = table.Rows[tempForm.iSelectedIndex]["fintBirthdayMonth"].ToString();
                    strBirthDay = table.Rows[tempForm.iSelectedIndex]["fintBirthdayDay"].ToString();
                    fdecvipdiscountrate = table.Rows[tempForm.iSelectedIndex]["fdecvipdiscountrate"].ToString();
                    strAddPointRuleID = table.Rows[tempForm.iSelectedIndex]["fchrAddPointRuleID"].ToString();
                    fintWechatID = table.Rows[tempForm.iSelectedIndex]["fintWechatID"].ToString();
                    fchrVIPMobilePhone = table.Rows[tempForm.iSelectedIndex]["fnarmobilephone"].ToString();
                    fchrOpenID = table.Rows[tempForm.iSelectedIndex]["fchrOpenID"].ToString();
                    fchrSource = table.Rows[tempForm.iSelectedIndex]["fchrSource"].ToString();
                    // The points shown come from the selection form, not from the table row.
                    txtIntegral.ControlValue = tempForm.Point.ToString();

                    if (string.IsNullOrEmpty(strCodeSelected))
                    {
                        txtVIPCard.TextBox.Text = tempForm.VipCode;
                        strCodeSelected = txtVIPCard.ControlValue.Trim();
                    }
                    txtConsumerName.TextBox.Text = tempForm.VipConsumerName;
                    VIPCardTypeID = tempForm.CardTypeID;
                    this.txtVIPCardClassName.ControlValue = tempForm.CardClassName;

                    strVipConsumerID = tempForm.VipConsumerID;
                    needCard = tempForm.NeedCard;
                    // Only the chosen row, in a clone of the table's schema, is kept as the member
                    // info for later use.
                    DataTable dtNew = table.Clone();
                    dtNew.Rows.Add(table.Rows[tempForm.iSelectedIndex].ItemArray);
                    VipOperate.dsVipInfo.Tables.Clear();
                    VipOperate.dsVipInfo.Tables.Add(dtNew);//填充完客户信息后，把查出来的客户信息保存
                    return true;
                }

                return false;
            }
            else
            {
                // Without a dialog, a preselected member id means the form resolved the choice
                // itself. The same fields are copied, except fchrSource, which keeps its earlier
                // value.
                if (!string.IsNullOrEmpty(tempForm.VipConsumerID))
                {
                    strVipIDSelected = tempForm.VipConsumerID;
                    strVIPPointPayRuleID = table.Rows[tempForm.iSelectedIndex]["fchrVIPPointPayRuleID"].ToString();
                    strVIPCardClassID = table.Rows[tempForm.iSelectedIndex]["fchrVIPCardClassID"].ToString();
                    strBirthYear = table.Rows[tempForm.iSelectedIndex]["fintBirthdayYear"].ToString();
                    strBirthMonth = table.Rows[tempForm.iSelectedIndex]["fintBirthdayMonth"].ToString();
                    strBirthDay = table.Rows[tempForm.iSelectedIndex]["fintBirthdayDay"].ToString();
                    fdecvipdiscountrate = table.Rows[tempForm.iSelectedIndex]["fdecvipdiscountrate"].ToString();
                    strAddPointRuleID = table.Rows[tempForm.iSelectedIndex]["fchrAddPointRuleID"].ToString();
                    fintWechatID = table.Rows[tempForm.iSelectedIndex]["fintWechatID"].ToString();
                    fchrVIPMobilePhone = table.Rows[tempForm.iSelectedIndex]["fnarmobilephone"].ToString();
                    fchrOpenID = table.Rows[tempForm.iSelectedIndex]["fchrOpenID"].ToString();
                    txtIntegral.ControlValue = tempForm.Point.ToString();
                    if (string.IsNullOrEmpty(strCodeSelected))
                    {
                        txtVIPCard.TextBox.Text = tempForm.VipCode;
                        strCodeSelected = txtVIPCard.ControlValue.Trim();
                    }
                    txtConsumerName.TextBox.Text = tempForm.VipConsumerName;
                    VIPCardTypeID = tempForm.CardTypeID;
                    this.txtVIPCardClassName.ControlValue = tempForm.CardClassName;

                    strVipConsumerID = tempForm.VipConsumerID;
                    needCard = tempForm.NeedCard;
                    DataTable dtNew = table.Clone();
                    dtNew.Rows.Add(table.Rows[tempForm.iSelectedIndex].ItemArray);
                    VipOperate.dsVipInfo.Tables.Clear();
                    VipOperate.dsVipInfo.Tables.Add(dtNew);//填充完客户信息后，把查出来的客户信息保存
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Card-required rule: unless the member's source is the one value exempted here, a class
        /// that needs a card fails with VIP0030 while the card box is empty.
        /// </summary>
        private bool CheckNeedCard
        {
            get
            {
                if (fchrSource != "电商平台")
                {
                    if (needCard && string.IsNullOrEmpty(txtVIPCard.ControlValue))
                    {
                        ItemData.MessageBox("VIP折扣", "VIP0030");
                        return false;
                    }
                    return true;
                }
                return true;
            }
        }

        /// <summary>
        /// Opens the add-member form, a button Load enables only with the right permission. On OK
        /// the boxes are filled with the new member, and the points box is set to zero.
        /// </summary>
        private void btAdd_Click(object sender, System.EventArgs e)
        {
            //会员增加
            //新窗口实现
            frmVIPConsumerInfoModify frm=new frmVIPConsumerInfoModify();
            frm.IsAddConsumer = true;
            frm.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0139;
            if (frm.ShowDialog() == DialogResult.OK)
            {
                this.txtVIPCard.TextBox.Text = frm.VIPCode;
                this.txtConsumerName.TextBox.Text = frm.ConsumerName;
                this.txtVIPCardClassName.TextBox.Text = frm.VIPCardClassName;
                this.txtIntegral.TextBox.Text = "0";
                this.btnOK.Select();
                this.btnOK.Focus();
                // Clearing the online detail and balance keeps an earlier member's figures out of
                // later point refreshes and lets the multi-row path show the stored balance.
                dtPoint.Clear();
                iBalance = 0;
            }

        }

        /// <summary>
        /// The arrow keys move between the card box, the name box below it and the payment-code box
        /// above it.
        /// </summary>
        private void txtVIPCard_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            switch (e.KeyValue)
            {
                case (int)System.Windows.Forms.Keys.Down:
                    this.txtConsumerName.Focus();
                    break;
                case (int)System.Windows.Forms.Keys.Up:
                    this.txtCashCode.Focus();
                    break;
            }
        }

        /// <summary>
        /// Form-level keys: Escape cancels, Enter runs the check, and the arrow keys move focus
        /// back to the card box.
        /// </summary>
        private void frmVipCardCode_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            txtVIPCard.IsEnterGoNextControl = false;
            switch (e.KeyValue)
            {
                case (int)System.Windows.Forms.Keys.Escape:
                    this.blnOK = false;
                    this.Close();
                    break;

                case (int)System.Windows.Forms.Keys.Return:
                    string strMustCard = "";
                    // With all three inputs empty, Enter only moves focus: from the card box to
                    // the name box, and from anywhere else to btnCancel.
                    if (txtConsumerName.ControlValue.Trim().Equals("") && txtVIPCard.ControlValue.Trim().Equals("") && txtCashCode.ControlValue.Trim().Equals(""))
                    {

                        if (this.ActiveControl == this.txtVIPCard)
                        {
                            txtConsumerName.Focus();
                        }
                        else
                        {
                            this.btnCancel.Focus();
                        }

                        return;
                    }

                    bool t_blnOK = false;
                    // Passing false asks for a fresh online point query.
                    t_blnOK = CheckVipCode(false);
                    if (!t_blnOK)
                    {
                        if (!this.treeView1.Focused)
                        {
                            // After a failed name-only search the name is kept and selected for
                            // correction. Otherwise all the derived fields and the name are
                            // cleared, and the card box takes focus.
                            if (txtConsumerName.ControlValue.Length > 0 && txtVIPCard.ControlValue.Length == 0)
                            {
                                this.txtIntegral.ControlValue = "";
                                this.txtVIPCardClassName.ControlValue = "";
                                m_CheckVipCardCode = txtVIPCard.ControlValue;
                                this.txtVIPCard.IsEnterGoNextControl = false;
                                this.txtConsumerName.Focus();
                                txtConsumerName.TextBox.TextBox.SelectAll();
                                return;

                            }
                            else
                            {
                                this.txtIntegral.ControlValue = "";
                                this.txtConsumerName.ControlValue = "";
                                this.txtVIPCardClassName.ControlValue = "";
                                m_CheckVipCardCode = txtVIPCard.ControlValue;
                                this.txtVIPCard.IsEnterGoNextControl = false;
                                this.txtVIPCard.Focus();
                            }
                        }
                        return;
                    }
                    // Success marks the member as confirmed.
                    isChecked = true;
                    m_CheckVipCardCode = txtVIPCard.ControlValue;
                    if (!strMustCard.Equals(""))
                    {
                        string strVipCode = txtVIPCard.ControlValue;
                        m_CheckVipCardCode = txtVIPCard.ControlValue;
                        if (strMustCard.Equals(strVipCode))
                        {
                            StringBuilder strTag = new StringBuilder();
                            strTag.Append(" <Data VipCardCode ='" + strVipCode.ToString() + "'");
                            strTag.Append("  VipDiscountLevelID ='" + VIPCardTypeID + "'>");
                            strTag.Append("</Data>");

                            this.Tag = strTag.ToString();
                            blnOK = true;
                            this.Close();
                            break;
                        }
                    }
                    if (this.treeView1.Focused)
                    {
                        if (isFastFocus)
                        {
                            isFastFocus = false;
                            break;
                        }
                    }

                    // Making btnOK1 the accept button means the next Enter clicks it, which runs
                    // btnOK_Click to validate and close.
                    this.AcceptButton = this.btnOK1;
                    break;
                case (int)System.Windows.Forms.Keys.Down://查询条件下箭头后跳to　查询结果
                    {
                        this.txtVIPCard.Focus();
                        break;
                    }
                case (int)System.Windows.Forms.Keys.Up:
                    if (!this.treeView1.Focused)
                    {
                        this.txtVIPCard.Focus();
                    }
                    break;
            }
        }

        /// <summary>
        /// Prepares the dialog. It hides the payment-code row when the server setting is off,
        /// enables Add only for operators with the member menu right, and unpacks caller input from
        /// Tag before running a first check.
        /// </summary>
        private void frmVipCardCode_Load(object sender, System.EventArgs e)
        {
            if (!Tools.GetBoolSysPara("UEServer"))//没有连接服务器
            {
                ChangeDisplayStyle(false);
            }
            //新建会员
            StringBuilder strSQL = new StringBuilder();
            // Counts Authority rows for the current operator on menu RM0200. A count above zero
            // enables Add; no row, or a count of zero, disables it.
            strSQL.AppendFormat("select count(fintAutoid) from  Authority  WITH(NOLOCK) where  fchrid='{0}' "
                , SqlText(SysPara.GetString("操作员ID")));
            strSQL.Append(" and fchrmenuname in(select fchrmenuname from  Menu  WITH(NOLOCK) where fchrmenuname='RM0200');");
            DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSQL.ToString());
            DataTable table = ds.Tables[0];
            if (table.Rows.Count > 0)
            {
                if (Tools.GetIntColumnValue(table.Rows[0][0]) > 0)
                {
                    this.btAdd.Enabled = true;
                }
                else
                {
                    this.btAdd.Enabled = false;
                }
            }
            else
            {
                this.btAdd.Enabled = false;
            }
            txtVIPCard.IsEnterGoNextControl = false;
            txtConsumerName.IsEnterGoNextControl = false;
            // Input arrives as an ArrayList in Tag: index 0 is the member id, 1 the card code, 2
            // the bill date, and an optional 3 holds the text 1 for isVipFromOwe. The list must
            // hold at least three entries for the index reads below.
            if (this.Tag != null && !this.Tag.ToString().Equals("") && this.Tag.GetType().Equals(typeof(ArrayList)))
            {
                ArrayList arrTag = (ArrayList)this.Tag;
                // Tag is emptied at once, so after a cancel it holds an empty string rather than
                // the input list.
                this.Tag = "";
                // A card code that is passed in also becomes the settled code, so CheckVipCode
                // does not split it.
                if (arrTag[1] != null)
                {
                    txtVIPCard.ControlValue = arrTag[1].ToString();
                    strCodeSelected = arrTag[1].ToString();
                }
                if (arrTag[2] != null)
                {
                    billDate = arrTag[2].ToString();
                }
                // A member id that is passed in counts as already confirmed.
                if (arrTag[0] != null)
                {
                    strVipConsumerID = arrTag[0].ToString();
                }
                if (!string.IsNullOrEmpty(strVipConsumerID))
                {
                    isChecked = true;
                }
                if (arrTag.Count >= 4 && arrTag[3] != null && arrTag[3].ToString() == "1")
                {
                    isVipFromOwe = true;
                }
                // A first check runs only when there is something to look up. Its result is not
                // used here; the call just fills the fields.
                if (!string.IsNullOrEmpty(txtVIPCard.ControlValue) || !string.IsNullOrEmpty(txtConsumerName.ControlValue) || !string.IsNullOrEmpty(strVipConsumerID))
                {
                    CheckVipCode(false);
                }
            }
        }

        /// <summary>
        /// Decrypts a value and falls back to the input unchanged when decryption throws, so plain
        /// text passes through.
        /// </summary>
        private string DataDecrypt(string password)
        {
            string str = "";
            try
            {
                str = DESCryptoServiceHelper.Decrypt(password);

            }
            catch
            {
                str = password;
            }
            return str;

        }

        private void txtVIPCard_Enter(object sender, EventArgs e)
        {
        }

        private void txtConsumerName_Enter(object sender, EventArgs e)
        {
        }

        private void txtConsumerName_Leave(object sender, EventArgs e)
        {
        }

        private void txtVIPCard_Leave(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// The first tick after StartTime flushes the keystroke buffer once.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            if (TimerTranFlag)
            {
                TimerTranFlag = false;
                ReadCardByEquipment();
            }

        }
        /// <summary>
        /// Flushes the reader-mode buffer. A buffer at least MaxReadLength long goes into the card
        /// box and runs the Enter path, and a shorter one is dropped: with a length of 8, 12345678
        /// is read and 1234 is discarded.
        /// </summary>
        private void ReadCardByEquipment()
        {
            if (!OnlyWriteByInPutRate)
            {
                if (!string.IsNullOrEmpty(pressTempString.Trim()) && pressTempString.Length >= businesOperate.MaxReadLength)
                {
                    txtVIPCard.TextBox.Text = pressTempString.Trim();
                    CardTextLeaveMethod();
                }

                // The buffer and timer are reset either way, so the next keystroke starts a new
                // read.
                pressTempString = "";
                timer1.Enabled = false;
            }
        }
        public void InitReadEquipment()
        {

        }
        /// <summary>
        /// Filters card-box keystrokes. In reader mode, characters IsNumbOrChart accepts go into
        /// pressTempString instead of the box, and any other key is swallowed, except backspace
        /// and, while the buffer holds text, Enter. Outside reader mode only those accepted
        /// characters, minus, Enter and backspace reach the box.
        /// </summary>
        private void TextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            e.Handled = false;
            if (Tools.GetStringSysPara("VIPCardMode") == "1")
            {
                // Every key starts the timer if it is idle, so the buffer is flushed one interval
                // after the first key of a burst.
                StartTime();
                if (e.KeyChar.ToString() == "\b") //删除键
                    return;
                if (e.KeyChar.ToString() == "\r" && pressTempString != "")
                    return;
                if (UFIDA.Retail.GatheringReceipt.business.BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                {
                    if (string.IsNullOrEmpty(pressTempString.Trim()))
                    {
                        pressTempString = e.KeyChar.ToString();
                    }
                    else
                    {
                        pressTempString += e.KeyChar.ToString();
                    }
                    e.Handled = true;
                }
                else
                {
                    e.Handled = true;
                }
            }
            else
            {
                if (e.KeyChar.ToString() == "\r" || e.KeyChar.ToString() == "\b")
                {

                }
                else
                {
                    if (!UFIDA.Retail.GatheringReceipt.business.BusinesOperate.IsNumbOrChart(e.KeyChar.ToString()))
                    {
                        if (!e.KeyChar.ToString().Equals("-"))
                        {
                            e.Handled = true;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Simulates Enter on the form, so scanned or buffered codes take the same check path as
        /// typed ones.
        /// </summary>
        private void CardTextLeaveMethod()
        {
            frmVipCardCode_KeyDown(this, new KeyEventArgs(Keys.Return));
        }
        /// <summary>
        /// 启动计时器
        /// </summary>
        public void StartTime()
        {
            #region 非焦点获取信息
            // A running timer is left alone, so the flush time counts from the first key of a
            // burst, not from the latest.
            if (timer1.Enabled) return;
            timer1.Enabled = true;
            TimerTranFlag = true;
            // The interval is taken from the reader settings each time the timer starts.
            timer1.Interval = Convert.ToInt32(businesOperate.TimeInterval);
            #endregion
        }

        private void frmVipCardCode_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Stopping the timer keeps a pending flush from firing while the form closes.
            timer1.Enabled = false;
        }
        /// <summary>
        /// 框体文本的翻译
        /// </summary>
        private void ApplyUIText()
        {
            // Captions, tooltips, button texts and the title are replaced with resource strings,
            // overriding the designer texts each time the form is shown.
            this.txtVIPCardClassName.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_Caption;
            this.txtVIPCardClassName.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtVIPCardClassName_ToolTips;
            this.txtVIPCard.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtVIPCard_Caption;
            this.txtVIPCard.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtVIPCard_ToolTips;
            this.txtIntegral.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtIntegral_Caption;
            this.txtIntegral.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtIntegral_ToolTips;
            this.txtConsumerName.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtConsumerName_Caption;
            this.txtConsumerName.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_txtConsumerName_ToolTips;
            this.btAdd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_btAdd_Text;
            this.btnOK1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_btnOK_Text;
            this.BtnCancel1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_btnCancel_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVipCardCode_Text;
        }
        /// <summary>
        /// Opens the scanner each time the form becomes active and, in reader mode, locks the name
        /// box. Exceptions are swallowed, so activation itself does not fail.
        /// </summary>
        private void frmVipCardCode_Activated(object sender, EventArgs e)
        {
            try
            {
                cardScanner1.OpenCardScanner();
                //当VIPCardMode 设置为1取消会员卡号的输入焦点时。只有通过会员卡读卡器才能、进行会员操作。
                if (Tools.GetStringSysPara("VIPCardMode") == "1")
                {
                    txtConsumerName.Enabled = false;
                    txtConsumerName.TextBox.BackColor = System.Drawing.SystemColors.Control;
                    txtConsumerName.BackText = null;
                    // If a read is already in progress, the card box becomes read-only. Otherwise
                    // the reader settings are loaded, the box is greyed and buffered reads are
                    // switched on.
                    if (timer1.Enabled)
                    {
                        txtVIPCard.TextBox.TextBox.ReadOnly = true;
                    }
                    else
                    {
                        //获取读卡器的启动和间隔时间
                        businesOperate.GetReadConfig();
                        this.txtVIPCard.TextBox.BackColor = System.Drawing.SystemColors.Control;
                        OnlyWriteByInPutRate = false;
                    }
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Closes the scanner while another window is active, pairing with the Activated handler.
        /// </summary>
        private void frmVipCardCode_Deactivate(object sender, EventArgs e)
        {
            cardScanner1.CloseCardScanner();
        }

        /// <summary>
        /// A code from the scanner replaces the card text and runs the Enter path.
        /// </summary>
        private void cardScanner1_cardScannedEvent(string cardCode)
        {
            this.txtVIPCard.TextBox.Text = cardCode;
            CardTextLeaveMethod();
        }

        /// <summary>
        /// Tells the scanner to accept a card only while the card box is enabled and focused.
        /// </summary>
        private bool cardScanner1_cardScanningEvent()
        {
            return txtVIPCard.TextBox.Enabled && txtVIPCard.TextBox.Focused;
        }

        /// <summary>
        /// When the card box is emptied, the scanner forgets its last code.
        /// </summary>
        private void TextBox_TextChanged(object sender, EventArgs e)
        {
            System.Windows.Forms.TextBox textBox = sender as System.Windows.Forms.TextBox;
            if (textBox.TextLength == 0)
                cardScanner1.ClearOldCardCode();
        }

        private void txtCashCode_Leave(object sender, EventArgs e)
        {
        }
    }
}
