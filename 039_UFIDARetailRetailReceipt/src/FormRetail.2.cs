/*
 * Part of the retail sales form: its field declarations, pass-through properties, constructors,
 * template loading, panel border painting and head-panel layout helpers. The parameterless
 * constructor styles the controls, opens the digital scale and calls Initilize. The template
 * overload then runs InitForm, which loads and checks the receipt XML template into xmlDoc and
 * runs the Init* steps in a fixed order. After that it builds the DoneBack and DoneSale tables.
 * The shared xmlDoc is the document exposed by XMLDocmModel. MoveItemIndex advances the col/row
 * cursor that AutoAddPanelHeight later reads to share out row heights.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt.business;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos.DigitalScale;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using UFIDA.SecondDevelop.Controls;

namespace UFIDA.Retail.RetailReceipt
{
	public partial class FormRetail : Form, ICheckableForm, IDataWindow
	{
        #region 字段

        /// <summary>
        /// Plain accessor over m_blnOK, which is declared in another part of this partial class;
        /// reading or writing it has no side effects.
        /// </summary>
        public bool blnOK
        {
            get
            {
                return this.m_blnOK;
            }
            set
            {
                this.m_blnOK = value;
            }
        }

        /// <summary>
        /// 当前单据创建时间
        /// </summary>
        public string BillDate
        {
            get
            {
                return this.billDate;
            }
            set
            {
                // Held as a string rather than a DateTime, so whatever format the caller assigns
                // is stored and returned unchanged.
                this.billDate = value;
            }
        }

        // 是否显示“销售推广”
        /// <summary>
        /// 是否显示“销售推广”
        /// </summary>
        public bool IsShowSalesPromotion = true;

        #region 界面UI文本国际化
        /// <summary>
        /// Copies localized captions and tooltips from the resource class onto the item search box,
        /// label and VIP labels. The constructor calls it right after InitializeComponent, so these
        /// texts replace whatever the designer set before any other setup runs.
        /// </summary>
        private void ApplyUIText()
        {
            refItem.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_refItem_Caption;
            refItem.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_refItem_ToolTips;
            label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_label1_Text;
            vipCardCodeLab.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_vipCardCodeLab_Caption;
            VIPCustNameLab.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_VIPCustNameLab_Caption;
            VIPLevel.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_VIPLevel_Caption;
            VIPPoint.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormRetail_VIPPoint_Caption;
        }
        #endregion

        /// <summary>
        /// Separate from objDS further down: C# names are case-sensitive, and only objDS is exposed
        /// through ItemDataDS.
        /// </summary>
        private DataSet objDs = new DataSet();
        private DataTable dtPoint = new DataTable();

        // 储存从Vip卡号查出的信息
        private string fchrVipPointPayRuleID = "";
        /// <summary>
        /// VIP card details start as empty strings, so they hold a defined value before any card
        /// lookup fills them.
        /// </summary>
        private string fchrVipCardClassID = "";
        private string fchrAddPointRuleID = "";
        private string fchrBirthYear = "";
        private string fchrBirthMonth = "";
        private string fchrBirthDay = "";
        private string fchrSource = "";
        private string fchrVipCardTypeID = "";
        private string fchrVipConsumerID = "";

        private string fchrCodeSelected = "";
        private string fchrVipIDSelected = "";
        private string m_CheckVipCardCode = "";

        /// <summary>
        /// 主窗体宽度
        /// </summary>
        private int formWidth = 500; // MDI 子窗体宽度

        #endregion

        #region 变量

        private bool OnlyWriteByInPutRate = true;
        // 修改Item时,是否按输入点的折扣率计算折扣额,否则按商品零售价计算折扣额
        private string pressTempString = "";

        // 不规则枪扫描条码存储变量

        // 业务操作类
        BusinesOperate businesOperate = new BusinesOperate();

        /// <summary>
        /// Created once together with the form, so the same VIP card search window instance is
        /// reused for every lookup.
        /// </summary>
        private frmVipCardCode vipSearch = new frmVipCardCode();

        // 当前单据创建时间
        private string billDate = "";

        public VipOperate vipOperator = new VipOperate();

        /// <summary>
        /// Holds the loaded bill template; this is the document the XMLDocmModel property returns,
        /// not xmlDocmModel.
        /// </summary>
        private XmlDocument xmlDoc = new XmlDocument();

        private XmlDocument xmlDocmModel = new XmlDocument();

        private XmlDocument xmlMerggedDoc = new XmlDocument();

        private string strStoreName = string.Empty;

        private RetailBillEvents objEvents = new RetailBillEvents();

        private DataSet objDS = new DataSet();

        public Discount.ItemData objItemData = new Discount.ItemData();

        public ModelDiscountInfo objMdlDisInfo = new ModelDiscountInfo();

        private ModelRetailVouch objMdlRetailVouch = new ModelRetailVouch();

        private ModelPrint objModelPrint = new ModelPrint();

        private string fchrDealSuspendID = "";

        public Dictionary<string, Image> ItemImageDic = new Dictionary<string, Image>();

        public string ReceiptNo = "";

        public string SaleTypeName = "";

        public DataTable LargessQuantityDt = new DataTable();

        /// <summary>
        /// Starts at DateTime.MinValue, so the first comparison against it sees the earliest
        /// possible time.
        /// </summary>
        private DateTime digitalScaleOldTime = DateTime.MinValue;

        private Font fontStoreName = new Font("微软雅黑", 18F, FontStyle.Bold);

        private string dealSuspendCode = "";

        /// <summary>
        /// Set when the form is constructed through Tools.CreateBillDate, so it keeps that time
        /// until DealSuspendDate is assigned.
        /// </summary>
        private DateTime dealSuspendDate = Tools.CreateBillDate();

        public UFIDA.Retail.Components.NewControls.ULabelControl OweSearch = new UFIDA.Retail.Components.NewControls.ULabelControl();

        private int iMargin = 2;

        private bool isFirstAdd = true;

        private bool isInit = true;

        private string refText = string.Empty;

        private DataSet objDsTypeItem = new DataSet();

        /// <summary>
        /// Starts at -1 rather than 0.
        /// </summary>
        public int isExistShow = -1;

        private string strSCID = "";
        #endregion

        #region 构造函数

        /// <summary>
        /// Order matters: designer controls must exist before ApplyUIText and the styling below
        /// touch them. Initilize runs last, after the scale has been opened.
        /// </summary>
        public FormRetail()
        {
            InitializeComponent();
            ApplyUIText();

            // Same background color that the panel Paint handlers use for their borders, so the
            // borders blend into the panel.
            this.headInfoPanel.BackColor = Color.FromArgb(238, 243, 250);
            this.ucRetailInfo.Height = this.RetailInfo.Height;
            this.ucRetailInfo.FormateForQuantity = SysPara.FormatQuantity();
            this.ucRetailInfo.FormateForMoney = SysPara.FormatMoney();

            // Totals start at zero so the summary control shows an empty bill before any item is
            // added.
            this.ucRetailInfo.Money = 0d;
            this.ucRetailInfo.Quantity = 0;
            this.ucRetailInfo.DiscountMoney = 0d;
            this.ucRetailInfo.TotalMoney = 0d;

            // Each scroll button gets a normal image and an "_a" image for its pressed state, with
            // no text.
            RetailTools.SetBtnStyle(ref this.btnGridUp, "", "scrollUpBtn.png", "scrollUpBtn_a.png", Color.White);
            RetailTools.SetBtnStyle(ref this.btnGridDown, "", "scrollDnBtn.png", "scrollDnBtn_a.png", Color.White);
            RetailTools.SetBtnStyle(ref this.btnGridLeft, "", "scrollLfBtn.PNG", "scrollLfBtn_a.PNG", Color.White);
            RetailTools.SetBtnStyle(ref this.btnGridRight, "", "scrollRTBtn.png", "scrollRTBtn_a.png", Color.White);
            RetailTools.SetBtnStyle(ref this.btnup1, "", "scrollUpBtn.png", "scrollUpBtn_a.png", Color.White);
            RetailTools.SetBtnStyle(ref this.btndown1, "", "scrollDnBtn.png", "scrollDnBtn_a.png", Color.White);
#region 进度条第一行的商品搜索框
            // The item search box at the top of the entry area uses touch-panel styling and has no
            // clear button.
            this.refItem.ShowBtnClear = false;
            this.refItem.TextBox.BorderColor = Color.FromArgb(229, 229, 229);
            this.refItem.Font = new Font("微软雅黑", 10F, FontStyle.Bold, GraphicsUnit.Point);
            this.refItem.ForeColor = Color.FromArgb(0, 0, 0);
            this.refItem.lblCaption.Font = new Font("微软雅黑", 13.5F, FontStyle.Bold, GraphicsUnit.Point);
            this.refItem.lblCaption.ForeColor = Color.FromArgb(0, 0, 0);
            this.refItem.IsTouchPanelStyle = true;
#endregion

#region 右上角会员UI
            this.VipSearchTxt.SelectButton.Font = new Font("微软雅黑", 9F, FontStyle.Bold, GraphicsUnit.Point, (byte)134);
            this.VipSearchTxt.SelectButton.Margin = new Padding(1);
            this.VipSearchTxt.SelectButton.Padding = new Padding(0, 0, 4, 0);
            this.VipSearchTxt.Margin = new Padding(2, 0, 9, 4);
            this.VipSearchTxt.TextBox.BorderColor = Color.FromArgb(229, 229, 229);
            this.VipSearchTxt.TextBox.ForeColor = Color.FromArgb(87, 86, 86);
            this.VipSearchTxt.TextBox.Font = new Font("微软雅黑", 9F, FontStyle.Bold, GraphicsUnit.Point, (byte)134);
            this.VipSearchTxt.CaptionFont = new Font("微软雅黑", 9F, FontStyle.Bold);
            // Only the search button, clear button, caption click and the text box Leave event are
            // wired here; the caption click goes to vipSearchTextBox_Enter.
            this.VipSearchTxt.SelectButton.Click += new EventHandler(this.VipSearchBtn_Click);
            this.VipSearchTxt.ClearButton.Click += new EventHandler(this.VipClearButton_Click);
            this.VipSearchTxt.LabelBackCap.Click += new EventHandler(vipSearchTextBox_Enter);
            this.VipSearchTxt.TextBox.Leave += new EventHandler(vipSearchTextBox_LostFocus);

#endregion
            #region digitalScale
            // Any failure while creating or opening the scale is only logged, so the form still
            // opens without a working scale.
            try
            {
                digitalScale = DigitalScaleFactory.GetInstanceByType();
                digitalScale.Open();
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
            #endregion

            // Static flag shared by every ItemData user; it is set to sales state here and again
            // at the end of the template constructor.
            UFIDA.Retail.Discount.ItemData.IsSaleState = true;
            this.Initilize();
        }

        /// <summary>
        /// Handles clicks on the VIP caption label. On a touch panel it opens the on-screen
        /// keyboard at (70, 300) in English mode, then it always calls InitReadEquipment so a card
        /// reader can supply the number.
        /// </summary>
        void vipSearchTextBox_Enter(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.OpenKeyboard(70, 300, true, InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.ShowTitle();
            }
            this.InitReadEquipment();
        }

        /// <summary>
        /// On touch panels, leaving the VIP text box detaches the keyboard from this window and
        /// minimizes it; otherwise nothing happens.
        /// </summary>
        private void vipSearchTextBox_LostFocus(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(this.Handle);
                KeyboardControl.SetMinStyle(1);
            }
        }

        /// <summary>
        /// 取模板的重载模式
        /// </summary>
        /// <param name="parentForm"></param>
        /// <param name="templateID"></param>
        public FormRetail(Form parentForm, string templateID)
            : this()
        {
            // this() has already run, so styling, scale setup and Initilize come before the
            // template is loaded. Errors from InitForm are shown in a message box and not
            // rethrown, so the tables below are created even when loading fails.
            try
            {
                // Stops the reference box from filling itself from its text when focus leaves it.
                refItem.FillControlOnTextLeave = false;
                this.InitForm(templateID);
                myGridView.ColumnHeadersDefaultCellStyle.BackColor = Color.White;
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
            // Clears the tag to an empty string rather than leaving it null.
            this.refItem.Tag = "";
            // DoneBack holds GUID, Quantity (double), ItemID in that order, while DoneSale below
            // holds GUID, ItemID, Quantity. Code that reads these tables by column index must
            // treat the two orders differently.
            this.DoneBack = new DataTable();
            this.DoneBack.Columns.Add("GUID");
            this.DoneBack.Columns.Add("Quantity", typeof(double));
            this.DoneBack.Columns.Add("ItemID");
            this.DoneSale = new DataTable();
            this.DoneSale.Columns.Add("GUID");
            this.DoneSale.Columns.Add("ItemID");
            this.DoneSale.Columns.Add("Quantity", typeof(double));
            UFIDA.Retail.Discount.ItemData.IsSaleState = true;
        }

        #endregion

        /// <summary>
        /// Grid font properties read and write the grid's own default cell styles, so an assignment
        /// takes effect on the grid at once.
        /// </summary>
        public Font FontGridCaption
        {
            get { return this.myGridView.ColumnHeadersDefaultCellStyle.Font; }
            set { this.myGridView.ColumnHeadersDefaultCellStyle.Font = value; }
        }

        public Font FontGridAlternatingRow
        {
            get { return this.myGridView.AlternatingRowsDefaultCellStyle.Font; }
            set { this.myGridView.AlternatingRowsDefaultCellStyle.Font = value; }
        }

        public Font FontGridRow
        {
            get { return this.myGridView.RowsDefaultCellStyle.Font; }
            set { this.myGridView.RowsDefaultCellStyle.Font = value; }
        }


        public Font FontBillDate
        {
            get { return this.fontBillDate; }
            set { this.fontBillDate = value; }
        }

        public Font FontShortCut
        {
            get { return fontShortCut; }
            set { fontShortCut = value; }
        }

        public Font FontStoreName
        {
            get { return this.fontStoreName; }
            // The setter refreshes StroeNamePanel so the store name is redrawn with the new font
            // right away.
            set { this.fontStoreName = value; this.StroeNamePanel.Refresh(); }
        }

        public Font FontTotal
        {
            get { return this.ucRetailInfo.TextFont; }
            set { this.ucRetailInfo.TextFont = value; }
        }

        public RetailBillEvents BillEvents
        {
            get { return this.objEvents; }
        }

        // 是否是换单开关状态
        public bool ChangeNoDoing
        {
            get { return this.changeNoDoing; }
            set { this.changeNoDoing = value; }
        }

        //是否是自提单开关状态
        public bool PickUpSelfDoing
        {
            get { return this.pickUpSelfDoing; }
            set { this.pickUpSelfDoing = value; }
        }
        public bool IsWXPayBack
        {
            get { return this.isWXPayBack; }
            set { this.isWXPayBack = value; }
        }
        /// <summary>
        /// Static, so every FormRetail instance shares one current bill date.
        /// </summary>
        public static DateTime CurVouchDate
        {
            get { return FormRetail.dtCurVouchDate; }
            set { FormRetail.dtCurVouchDate = value; }
        }

        public UFIDA.Retail.Discount.ReturnType CurReturnType
        {
            get { return curReturnType; }
            set { curReturnType = value; }
        }

        public string DealSuspendID
        {
            get
            {
                return this.fchrDealSuspendID;
            }
            set
            {
                this.fchrDealSuspendID = value;
            }
        }

        public bool PrintOnOff
        {
            get { return this.printOnOff; }
            set { this.printOnOff = value; }
        }

        public bool SystemPrintOnOff
        {
            get { return this.systemPrintOnOff; }
            set { this.systemPrintOnOff = value; }
        }

        public string DealSuspendCode
        {
            get
            {
                return this.dealSuspendCode;
            }
            set
            {
                this.dealSuspendCode = value;
            }
        }

        public DateTime DealSuspendDate
        {
            get
            {
                return this.dealSuspendDate;
            }
            set
            {
                this.dealSuspendDate = value;
            }
        }

        public ModelPrint ModelPrint
        {
            get
            {
                return this.objModelPrint;
            }
            set
            {
                this.objModelPrint = value;
            }
        }

        public Discount.IDiscount IDiscount
        {
            get
            {
                return this.objIDiscount;
            }
            set
            {
                this.objIDiscount = value;
            }
        }

        /// <summary>
        /// 促销数据和列表项
        /// </summary>
        public DataSet ItemDataDS
        {
            get
            {
                return this.objDS;
            }
            set
            {
                this.objDS = value;
            }
        }

        public Discount.ItemData ItemData
        {
            get
            {
                return this.objItemData;
            }
            set
            {
                // The incoming ItemData is bound to this form's reference box and grid before it
                // is stored, so any ItemData assigned here drives these controls.
                value.RefControl = this.refItem;
                value.ItemGridView = this.myGridView;
                this.objItemData = value;
            }
        }

        public ModelDiscountInfo ModelDisInfo
        {
            get
            {
                return this.objMdlDisInfo;
            }
            set
            {
                this.objMdlDisInfo = value;
            }
        }

        public ModelRetailVouch ModelRetailVouch
        {
            get
            {
                return this.objMdlRetailVouch;
            }
            set
            {
                this.objMdlRetailVouch = value;
            }
        }

        /// <summary>
        /// 当前焦点行
        /// </summary>
        public int RowIndex
        {
            // Recomputes currentRow on each read. With no current row it returns 0, the same value
            // as the first row.
            get
            {
                if (this.myGridView.CurrentRow != null)
                {
                    this.currentRow = this.myGridView.CurrentRow.Index;
                }
                else
                {
                    this.currentRow = 0;
                }
                return this.currentRow;
            }
        }

        public XmlDocument XMLDocmModel
        {
            get
            {
                // Returns and replaces xmlDoc, the template loaded in InitForm.
                return this.xmlDoc;
            }
            set
            {
                this.xmlDoc = value;
            }
        }

        // 按积分兑换
        public bool IsSaleByVipPoint
        {
            get { return this.isSaleByVipPoint; }
            set { this.isSaleByVipPoint = value; }
        }

        /// <summary>
        /// 校验单据模板文件
        /// </summary>
        private void CheckTemplateFile()
        {
            // Loads PosPrint.config from Data\XML\Template under the parent of the startup folder,
            // e.g. startup C:\POS\bin gives C:\POS\Data\XML\Template\PosPrint.config. Load throws
            // if the file is absent.
            string templateFullName = "";
            DirectoryInfo dir = new DirectoryInfo(System.Windows.Forms.Application.StartupPath);

            // 添加的内容：提示用户为纸张设置可用的高度，方法：删除原来模板，并把新的模板复制到模板目录
            templateFullName = dir.Parent.FullName + @"\Data\XML\Template\PosPrint.config";
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(templateFullName);
            XmlNode node = xmlDoc.SelectSingleNode("configuration/appSettings/add[@key='isUsePaperHeight']");
            // Missing isUsePaperHeight key triggers the migration: show instructions, delete the
            // temporary template, then replace the receipt template with a copy of the base
            // receipt bill file.
            if (node == null)
            {
                // 提示用户说明新零售单模板的用法
                RetailMessageBox.ShowInformation(@"大家好：
由于零售小票打印增加按单打印功能，致使零售打印模板有修改和扩充，另外本次系统合并过程中也增加小票打印的高度设置，现此发布新零售小票模板和配置文件，
使用方法：
1、示例客户零售店请先将新零售模板【单据_零售单模板.xml】临时拷贝到自己电脑的桌面；
2、关闭POS机窗口，并打开客户端安装目录下的文件夹：【data\xml\template\】删除此文件夹下的【单据_零售单.xml】和【单据_零售单模板.xml】
3、将需要使用的新零售单的模板拷贝到【data\xml\template\】文件夹下面。
4、打开示例客户客户端安装目录下的文件夹：【data\orderPrint\】删除此文件夹下的【client.ini】文件。
5、关闭客户端，删除桌面文件【本产品(UFIDA.RetailPOS.exe)快捷方式】和开始菜单的程序图标，然后手动以管理员身份打开客户端安装目录下的 UFIDA.RetailPOS.exe 程序。
6、经过前几步后，最后【打印机设置】，然后【开单设置】-->【小票设置】立即生效，即可使用新的零售小票模板。
7、如果小票高度与实际纸张高度不符合，请打开目录【bin/config】下的文件：【PosPrint.config】,将值【isUsePaperHeight=false】改为【isUsePaperHeight=true】,
   然后重启pos即可生效！
" +
                   @"
大家有什么问题可以拨打客服电话：000-00000000或者微信客服.
示例软件有限公司 技术部                 2015年3月4日
");
                // 处理删除原来故障模板
                templateFullName = Tools.GetTemplateFileFullName(dir.Parent.FullName + @"\Data\XML\Receipt\单据_零售单临时模板.xml");
                if (System.IO.File.Exists(templateFullName))
                    System.IO.File.Delete(templateFullName);

                // 处理替换新模板
                templateFullName = Tools.GetTemplateFileFullName(dir.Parent.FullName + @"\Data\XML\Receipt\单据_零售单模板.xml");
                if (System.IO.File.Exists(templateFullName))
                    System.IO.File.Delete(templateFullName);
                String copyFile = dir.Parent.FullName + @"\Data\XML\Receipt\单据_零售单.xml";
                // File.Copy without overwrite; the target was just deleted if it existed, so the
                // copy only fails if the source file is missing or the target cannot be written.
                System.IO.File.Copy(copyFile, templateFullName);
            }
        }

        /// <summary>
        /// 窗体载入
        /// </summary>
        private void InitForm(string templateID)
        {
            // Outside touch-panel mode the search bar is shown in the bottom area, which grows by
            // its height. btn_down is removed and added again so it comes after search_down in the
            // Controls collection.
            if (!Tools.GetBoolSysPara("IsTouchPanel"))
            {
                this.search_down.Visible = true;
                this.bill_bottom.Controls.Add(this.search_down);
                this.bill_bottom.Height = this.search_down.Size.Height + this.bill_bottom.Height;
                this.bill_bottom.Controls.Remove(this.btn_down);
                this.bill_bottom.Controls.Add(this.btn_down);
            }
            // templateName is the template to load; OldFormat names the older bill file that
            // overwrites it when the template lacks the promotion-mode member.
            string templateName = "单据_零售单模板";
            string OldFormat = "单据_零售单";

            //定位
            this.Width = Screen.PrimaryScreen.WorkingArea.Width;
            this.Height = Screen.PrimaryScreen.WorkingArea.Height;
            this.ucRetailInfo.Height = this.RetailInfo.Height;
            string dayOfWeek = CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(DateTime.Now.DayOfWeek);
            // Keeps only the first space-separated token of the formatted date-time (the date
            // part) and appends the local day name.
            SysDate.Text = DateTime.Now.ToString(SysPara.FormatDateTime()).Split(" ".ToCharArray())[0] + " " + dayOfWeek;
            this.Location = new System.Drawing.Point(0, 0);

            this.strStoreName = Tools.GetStringSysPara("StoreName");

            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0308;

            // The events object gets its form reference before any template work, so handlers have
            // a form to call from the start.
            this.objEvents.FormRetail = this;
            // With a null XmlResolver, external DTDs and entities named in the template are not
            // fetched.
            this.xmlDoc = new XmlDocument();
            this.xmlDoc.XmlResolver = null;
            try
            {
                // The path is DataPath\xml\Receipt\ plus the name returned by
                // Tools.GetTemplateFile and ".xml". A missing file skips this check entirely.
                string templatePath = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), Tools.GetTemplateFile(templateName));
                if (File.Exists(templatePath))  // 模版存在
                {
                    xmlDoc.Load(templatePath);
                    XmlNode xn = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fchrProMode']");
                    // No fchrProMode member under the entity area: the old-format file is copied
                    // over the template with overwrite, and xmlDoc is reset to an empty document
                    // for GetXmlDocument to fill.
                    if (null == xn)  // 新的促销模式还未包含进来，使用原始的零售单模版
                    {
                        string oldTemplate = string.Format(@"{0}\xml\Receipt\{1}.xml", Tools.GetStringSysPara("DataPath"), OldFormat);
                        System.IO.File.Copy(oldTemplate, templatePath, true);
                        xmlDoc = new XmlDocument();
                    }
                    templatePath = null;
                }
            }
            catch (Exception eNoUse)
            {
                // Any exception here is logged and InitForm returns early, so template lookup,
                // validation and every Init* step below are skipped.
                Logger.WriteLine(templateName + ".xml不是最新版本，更新开单模版出现异常" + eNoUse.ToString());
                return;
            }

            // GetXmlDocument is tried with modes 0, 1 and 2 in turn, stopping at the first call
            // that returns true.
            bool TemplateNotFound = GetXmlDocument(templateID, 0);
            if (!TemplateNotFound)
            {
                TemplateNotFound = GetXmlDocument(templateID, 1);
            }
            if (!TemplateNotFound)
            {
                TemplateNotFound = GetXmlDocument(templateID, 2);
            }

            // 取模版Xml失败
            if (!TemplateNotFound)
            {
                // Shown only when all three modes returned false; execution still continues to the
                // lines below.
                RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0048, templateName));
            }

            // The caption includes the hotkey from the template's VIPEnterDiscount function key,
            // e.g. KeyText "F5" gives "会员(F5)：".
            XmlNode searchCustomerNode = xmlDoc.SelectSingleNode("Root/单据功能描述区/功能键[@Name='VIPEnterDiscount']");
            string keyText = searchCustomerNode.Attributes["KeyText"].Value;
            this.VipSearchTxt.Caption = "会员(" + keyText + ")：";

            // server验证子句的合法性
            ValidOperator validOperator = new ValidOperator();
            // The validator receives the loaded template and checks its clauses before the UI is
            // built from it.
            validOperator.DocmModel = xmlDoc;
            validOperator.Operator();

            // 载入Logo
            this.IniLogo();

            this.InitItemDock();

            this.InitGridView();

            this.InitStatus();

            this.InitItemRef();

            this.IniEntity();

            // The static template name is set before SetBillHead(true) builds the bill head.
            UFIDA.Retail.Discount.ItemData.TemplateName = templateName;
            this.SetBillHead(true);

            this.setHangBtnText();
            bool isReturnReason = false;
            // The template's ItemInfoDisplay IsShow attribute wins when the node exists; only
            // without it does the IsItemInfoDisplay system parameter decide. False collapses the
            // item info panel to zero width.
            XmlNode nodeReturnReason = xmlDoc.SelectSingleNode("Root/ItemInfoDisplay");
            if (nodeReturnReason != null)
            {
                isReturnReason = Tools.GetBoolColumnValue(nodeReturnReason.Attributes["IsShow"].Value);
            }
            else
            {
                isReturnReason = SysPara.GetBoolean("IsItemInfoDisplay");
            }
            Logger.WriteLine("IsItemInfoDisplay=" + isReturnReason.ToString());
            if (!isReturnReason)
            {
                ItemInfoPanel.Width = 0;
            }

            #region 字体设置
            // Built after all Init* steps so the template's fonts are applied to controls that
            // already exist.
            fontManager = new FontApplier(this.xmlDoc, this);
            //菜单长宽占比设置
            this.InitItemPercentage();

            #endregion

            // The promotion tab is always removed from the right tab control.
            tabControlRight.TabPages.Remove(tabPromotion);
        }

        /// <summary>
        /// Draws a 1-pixel border on all four sides in the head panel background color; the next
        /// three handlers do the same for their panels.
        /// </summary>
        private void HeadPanel_Paint(object sender, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, this.HeadPanel.ClientRectangle, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid);
        }

        private void RowEditPanel_Paint(object sender, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, this.RowEditPanel.ClientRectangle, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid);
        }

        private void MainFrame_Paint(object sender, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, this.MainFrame.ClientRectangle, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid);
        }

        private void ItemInfoPanel_Paint(object sender, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, this.ItemInfoPanel.ClientRectangle, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid);
        }

        private void PanelVipInfo_Paint(object sender, PaintEventArgs e)
        {
            ControlPaint.DrawBorder(e.Graphics, this.PanelVipInfo.ClientRectangle, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid, Color.FromArgb(238, 243, 250), 1, ButtonBorderStyle.Solid);
        }

        private void picItem_Paint(object sender, PaintEventArgs e)
        {
            // The item picture gets a light grey border instead, so it stands out against the
            // panel background.
            ControlPaint.DrawBorder(e.Graphics, this.picItem.ClientRectangle, Color.FromArgb(229, 229, 229), 1, ButtonBorderStyle.Solid, Color.FromArgb(229, 229, 229), 1, ButtonBorderStyle.Solid, Color.FromArgb(229, 229, 229), 1, ButtonBorderStyle.Solid, Color.FromArgb(229, 229, 229), 1, ButtonBorderStyle.Solid);
        }

        /// <summary>
        /// Moves the head-layout cursor by colAddCount columns. In normal mode col stays within
        /// 0..2, with IsReSetHead within 0..3. Any overrun wraps to column 0 of the next row, with
        /// no carry-over: col 2 + 1 in normal mode gives col 0 and row + 1, while in IsReSetHead
        /// mode it gives col 3. col 1 + 2 in normal mode also gives col 0, not col 1.
        /// </summary>
        private void MoveItemIndex(int colAddCount, bool IsReSetHead)
        {
            if (!IsReSetHead)
            {
                //col为head面板的第几列（0-2）
                if (col + colAddCount <= 2)
                {
                    col = col + colAddCount;
                }
                else
                {
                    col = 0;
                    row++;
                }
            }
            else
            {
                if (col + colAddCount <= 3)
                {
                    col = col + colAddCount;
                }
                else
                {
                    col = 0;
                    row++;
                }
            }
        }

        /// <summary>
        /// Grows the VIP panel and the head panel by 30 pixels and adds one row to the head table.
        /// Every row is then set to the same percent value, Height / (row + 1) in integer division,
        /// e.g. height 120 with row 2 gives 40 each. Equal percent values give the rows equal
        /// shares, so row must already reflect the rows placed through MoveItemIndex.
        /// </summary>
        public void AutoAddPanelHeight()
        {
            this.PanelVipInfo.Height = this.PanelVipInfo.Height + 30;
            this.headInfoPanel.Height = this.headInfoPanel.Height + 30;
            this.headInfoPanel.RowCount += 1;
            this.headInfoPanel.RowStyles.Add(new RowStyle());
            for (int i = 0; i < this.headInfoPanel.RowStyles.Count; i++)
            {
                this.headInfoPanel.RowStyles[i].SizeType = SizeType.Percent;
                this.headInfoPanel.RowStyles[i].Height = (this.headInfoPanel.Height) / (row + 1);
            }
        }
    }
}
