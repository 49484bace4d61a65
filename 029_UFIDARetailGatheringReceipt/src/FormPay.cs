/*
 * Payment-collection form for retail receipts; this part holds its state, construction, layout and
 * settlement-button helpers. A settings XML, given to the two-argument constructor or to
 * LoadInitXML, sets the receipt type and pay type, the card and gift-token flags, the owed amount
 * and the bill ID. When an original bill ID is present, its collected amount is read from
 * RetailVouch and stored negated. Return and recharge pay types are turned into direct collection,
 * and return receipts get their own captions. Both paths decide the e-invoice checkbox from system
 * parameters. Layout runs InitFormForSize, then InitForm, then InitSize, so InitSize's sizes and
 * positions win; the static Instance property instead builds a shared form that gets its settings
 * only through LoadInitXML.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.NPos;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.BankPosInterface;
using System.IO;
using UFIDA.Retail.Utility;
using System.Runtime.InteropServices;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 收款窗体
    /// </summary>
    public partial class FormPay : UFormBaseNew, ICheckableForm
    {
        #region 变量定义

        /// <summary>
        /// Flag values for the Win32 AnimateWindow call declared below; they are meant to be OR-ed
        /// together, e.g. AW_SLIDE | AW_HOR_POSITIVE gives 262145.
        /// </summary>
        private const int AW_HOR_POSITIVE = 1;
        private const int AW_HOR_NEGATIVE = 2;
        private const int AW_VER_POSITIVE = 4;
        private const int AW_VER_NEGATIVE = 8;
        private const int AW_CENTER = 16;
        private const int AW_HIDE = 65536;
        private const int AW_ACTIVATE = 131072;
        private const int AW_SLIDE = 262144;
        private const int AW_BLEND = 524288;

        /// <summary>
        /// Platform call into user32's AnimateWindow; it takes a window handle, a duration in
        /// milliseconds and a flag combination, and returns false when the animation cannot run.
        /// </summary>
        [DllImport("user32", EntryPoint = "AnimateWindow")]
        private static extern bool AnimateWindow(IntPtr hwnd, int dwTime, int dwFlags);

        public Boolean isECOrder;
        /// <summary>
        /// 微信ID
        /// </summary>
        private string wechatID;
        /// <summary>
        ///  会员优惠范围明细表
        /// </summary>
        public DataTable dtDetailScopes;
        /// <summary>
        /// 是否欠款收款窗体
        /// </summary>
        protected bool isOwePayForm = false;

        /// <summary>
        /// 微信ID
        /// </summary>
        public string WechatID
        {
            get { return wechatID; }
            set { wechatID = value; }
        }

        /// <summary>
        /// 零售日期
        /// </summary>
        private DateTime retailVouchDate;

        /// <summary>
        /// 会员卡号
        /// </summary>
        private string vipCardCode;
        /// <summary>
        /// 会员卡号
        /// </summary>
        public string VipCardCode
        {
            get
            {
                return vipCardCode;
            }
            set
            {
                vipCardCode = value;
            }
        }
        /// <summary>
        /// 会员共享身份ID
        /// </summary>
        private string vipConsumerID;
        /// <summary>
        /// 会员共享身份ID
        /// </summary>
        public string VipConsumerID
        {
            get
            {
                return vipConsumerID;
            }
            set
            {
                vipConsumerID = value;
                // Only an exact empty string resets both permission flags to 1 (allowed); null or
                // any other value leaves isAllowStoreCard and isAllowGiftToken as they were.
                if (vipConsumerID == string.Empty)
                {
                    this.isAllowStoreCard = 1;
                    this.isAllowGiftToken = 1;
                }
            }
        }

        /// <summary>
        /// 结算过滤条件
        /// </summary>
        protected string strSettleFilter;

        /// <summary>
        /// 预售状态
        /// </summary>
        private int iPresellType;
        /// <summary>
        ///  预售单预售状态
        /// </summary>
        private int iPresellState;

        /// <summary>
        /// 脱机标志
        /// </summary>
        protected int iOffLine;

        /// <summary>
        /// 脱机标志
        /// </summary>
        public int OffLine
        {
            get { return iOffLine; }
            set { iOffLine = value; }
        }

        /// <summary>
        ///  联机或脱机数据处理方法，多线程方式为1
        /// </summary>
        private int iOfflinePointed = 1;

        /// <summary>
        /// 是否可点同单ID的结账窗体判断
        /// </summary>
        protected bool canOpened = true;
 
        /// <summary>
        /// 虚单预售退货时定义的参数集合
        /// </summary>
        private VirtualPresellBackData virtualPresellBackData;

        /// <summary>
        /// 是否是虚单预售退货
        /// </summary>
        private bool IsVirtualPresellBack = false;

        private double m_dblTotalOweMoney = 0;

        /// <summary>
        /// 预售单退货时的参照单据欠款
        /// </summary>
        private double dOweGatheringMoney = -1d;

        /// <summary>
        /// 预售单退货时的参照单据欠款
        /// </summary>
        public double OweGatheringMoney
        {
            get { return dOweGatheringMoney; }
            set { dOweGatheringMoney = value; }
        }
        /// <summary>
        /// 零售退货单ID
        /// </summary>
        private string strCoRetailVouchID = "";

        /// <summary>
        /// 零售退货单ID
        /// </summary>
        public string CoRetailVouchID
        {
            get { return strCoRetailVouchID; }
            set { strCoRetailVouchID = value; }
        }

        #endregion    

        private double m_dblTotalRealMoney = 0;
        private UFIDA.Retail.NPos.ILineDisplayControlExt disPlayControl = null;
        private IDataWindowContainer2 _parent;
        private bool bExitWindow;
        private bool isFirstLoad;
        private bool isFillControl;
        protected int intDefaultHeight;
        private string strDetailID = "";
        /// <summary>
        /// 收款单计算结账Session ID 信息
        /// </summary>
        public GatheringSession gatheringData = new GatheringSession();
        /// <summary>
        /// Reads and writes straight through gatheringData, so assigning a new GatheringSession to
        /// that public field also changes what this property returns.
        /// </summary>
        public string GatheringDetailID
        {
            get { return gatheringData.GatheringDetailID; }
            set { gatheringData.GatheringDetailID = value; }
        }
        public YLCashCode ylCashCode = default(YLCashCode);
        /// <summary>
        /// 是否允许储值卡（现在只存在，不控制。）0不允许，1允许.-1为点击了测试
        /// </summary>
        public int isAllowStoreCard = -1;
        /// <summary>
        /// 是否允许 礼品券。。。。同上。。
        /// </summary>
        public int isAllowGiftToken = -1;
        /// <summary>
        /// 零售单ID
        /// </summary>
        public string m_sRetailVouchID = "";
        /// <summary>
        /// 零售单号
        /// </summary>
        private string m_sRetailVouchNo = "";

        /// <summary>
        /// 结算方式ID
        /// </summary>
        protected string m_sSettleID = "";
        /// <summary>
        /// 现金ID
        /// </summary>
        protected string m_sCashID = "";

        /// <summary>
        /// 结算方式名称
        /// </summary>
        private string strSettleName = "";
        /// <summary>
        /// 收款单ID
        /// </summary>
        private string m_sGatheringVouchID = "";
        /// <summary>
        /// 收款单号
        /// </summary>
        private string m_sGatheringReceiptNo = "";
        /// <summary>
        /// 单据类型
        /// </summary>
        public string m_sReceiptType = "";
        /// <summary>
        /// 收款类型
        /// </summary>
        private string m_sPayType = "";

        /// <summary>
        /// 储蓄卡为特殊结算方式需要Form一起传下去收款,结算界面  礼品券
        /// </summary>
        protected Hashtable objGiftTokenCodeForm = new Hashtable();
        private Hashtable htKey = new Hashtable();

        private XmlDocument xmlDoc = new XmlDocument();
        /// <summary>
        /// Fixed colour palette for buttons and grid rows, built once per form instance.
        /// </summary>
        private readonly Color Color_Button_ForeColor = Color.Black;
        private readonly Color Color_Button_BackColor = Color.FromArgb(232, 247, 250);
        private readonly Color Color_Button_BorderColor = Color.FromArgb(193, 229, 241);
        private readonly Color Color_Button_MouseDownBackColor = Color.FromArgb(193, 229, 241);
        private readonly Color Color_Grid_SelectedRowColor = Color.FromArgb(251, 246, 216);
        private readonly Color Color_Grid_BorderColor = Color.FromArgb(235, 235, 235);
        private readonly Color Color_Grid_AlternatingRowColor = Color.FromArgb(238, 243, 249);
        /// <summary>
        /// Evaluated once, when the form object is constructed, not each time the form is shown.
        /// </summary>
        private DateTime receipDate = Tools.CreateBillDate();
        private XmlDocument objTemplate = new XmlDocument();
        private Dictionary<string, Control> settleButtons = new Dictionary<string, Control>();
        private int iProfitTo = 2;
        private string strPresellStoreID = "";
        private string strShipmentStoreID = "";
        private string isExistShow = "";
        private bool isOpenForm = true;
        private Hashtable _hst_custom_settlement = new Hashtable();
        private string fchrPromotionPloyIDs = "";
        private MdlPrintTemplate objGathPrintTemplate = new MdlPrintTemplate();
        private MdlPrintTemplate objRetailPrintTemplate = new MdlPrintTemplate();

        /// <summary>
        /// 付款给客户的单据DataSet
        /// </summary>
        private DataSet billData;

        /// <summary>
        /// 是否为发货收款
        /// </summary>
        private bool IsForOtherStore;

        /// <summary>
        /// 是否支付上样外单欠款
        /// </summary>
        private bool isOweSale;
        /// <summary>
        /// 会员储值卡卡号
        /// </summary>
        private string mDiscountCardNo;
        /// <summary>
        /// 会员储值卡ID
        /// </summary>
        private string mDiscountCardCode;

        /// <summary>
        /// 会员储值卡卡号
        /// </summary>
        public string DiscountCardNo
        {
            get { return mDiscountCardNo; }
            set { mDiscountCardNo = value; }
        }

        /// <summary>
        /// 会员储值卡ID
        /// </summary>
        public string DiscountCardCode
        {
            get { return mDiscountCardCode; }
            set { mDiscountCardCode = value; }
        }

        /// <summary>
        /// 欠款客户类
        /// </summary>
        public OweCustomer oweCustomer;
        /// <summary>
        /// 退货单列表信息
        /// </summary>
        private DataTable retailItemData;

        /// <summary>
        /// 是否全退标志
        /// </summary>
        private bool bIsAllBack = false;
        /// <summary>
        /// 是否成功
        /// </summary>
        private bool isSuccess = false;
        /// <summary>
        /// 根据数量来退货
        /// </summary>
        private bool isToeInvoice = false;

        /// <summary>
        /// 退货单列表信息
        /// </summary>
        public DataTable RetailItemData
        {
            get { return retailItemData; }
            set { retailItemData = value; }
        }

        /// <summary>
        /// 是否全退标志
        /// </summary>
        public bool IsAllBack
        {
            get { return bIsAllBack; }
            set { bIsAllBack = value; }
        }

        /// <summary>
        /// 是否成功
        /// </summary>
        public bool IsSuccess
        {
            get { return isSuccess; }
            set { isSuccess = value; }
        }

        /// <summary>
        /// 根据数量来退货
        /// </summary>
        public bool IsToeInvoice
        {
            get { return isToeInvoice; }
            set { isToeInvoice = value; }
        }

        /// <summary>
        /// The events use explicit add and remove accessors that keep the subscribers in private
        /// delegate fields, so this class can invoke them directly; adding to a null delegate field
        /// simply creates it.
        /// </summary>
        private PayDelegate payHandler;
        public event PayDelegate PayHandler
        {
            add { payHandler += value; }
            remove { payHandler -= value; }
        }

        private CancelDelegate cancelHandler;
        public event CancelDelegate CancelHandler
        {
            add { cancelHandler += value; }
            remove { cancelHandler -= value; }
        }

        private int iCurPageItemCount;
        private bool IsOldBillOrNotOldBillBack;
        public bool IsModelCall;
        private double EffectMoneyValue;
        private bool isExistBackItem;
        private bool isAllBackItem;
        private DataTable referBackTable;
        private object oQuantity;
        private bool isChokeExec;
        private int intValue;
        private int presellBillState;
        private bool fbitIsExistGiftTokeyItem;
        private bool fbitIsExistCardCordItem;
        private bool fbitIsExistGiftTokeyItemAddMoney;

        #region 控件

        private IContainer components;
        public Panel palOweCustomer;
        public Panel panelEmpty;
        public URefControl refOweCustomer;
        public UButton btnOK1;
        public UButton btnCancel1;
        public Panel palHead;
        public Panel palTop;
        public UTextInfo txtMemo;
        public URefControl refRetailVouch;
        public Panel PlShipmentDateTime;
        public UTextInfo txtPlanShipmentDateTiem;
        public UTextInfo txtShipmentDate;
        protected Label label3;
        public Panel plPresell;
        public UTextInfo txtGatheringMoney;
        public UTextInfo txtAllFactSellMoney;
        public Panel SettlePanel;
        public Panel palGrid;
        public UControlDataGrid myGridView;
        protected UButton btnOwnMoney;
        private TableLayoutPanel tablePanelShow;
        protected UControlLable labOwnMoneyText;
        public UControlLable labOwnMoneyValue;
        public UControlLable labEffectMoneyText;
        public UControlLable labEffectMoneyValue;
        protected UControlLable labRealMoneyText;
        protected UControlLable labRealMoneyValue;
        private PictureBox pictureBox1;
        private Panel panel1;
        public FlowLayoutPanel SettleLayoutPanel;
        private DataGridViewButtonColumn dataGridViewButtonColumn1;
        protected UButton btnBank;
        private Panel panel2;
        private DataGridViewTextBoxColumn fchrGatheringVouchDetailID;
        private DataGridViewTextBoxColumn fbitVipNoPoint;
        private DataGridViewTextBoxColumn fbitIsStoredCard;
        private DataGridViewTextBoxColumn fbitIsGiftToken;
        private DataGridViewCheckBoxColumn colCash;
        private DataGridViewCheckBoxColumn colDefault;
        private DataGridViewTextBoxColumn colUserInterface;
        private DataGridViewTextBoxColumn colSettleID;
        private DataGridViewTextBoxColumn colStyleName;
        private DataGridViewTextBoxColumn flotMoney;
        private DataGridViewTextBoxColumn flotOverflowMoney;
        private DataGridViewCheckBoxColumn fbitStoredCardTopUp;
        private DataGridViewCheckBoxColumn fbitSaleGathering;
        private DataGridViewTextBoxColumn colBankName;
        private DataGridViewTextBoxColumn colBankCode;
        private DataGridViewTextBoxColumn colBillNo;
        private DataGridViewTextBoxColumn fbitBank;
        private DataGridViewTextBoxColumn fbitAllinPayBank;
        private DataGridViewTextBoxColumn fbitAllinPayWT;
        private DataGridViewTextBoxColumn fbitWXPay;
        private DataGridViewTextBoxColumn fbitPaypal;
        private DataGridViewTextBoxColumn fintPayType;
        protected UButton btnConfirm;
        private CheckBox chbxEInvoice;

        #endregion

        #region 属性

        /// <summary>
        /// 预售单状态
        /// </summary>
        public int PresellState
        {
            get { return iPresellState; }
            set { iPresellState = value; }
        }

        public int PresellType
        {
            get { return iPresellType; }
            set { iPresellType = value; }
        }

        /// <summary>
        /// 是否支付上样外单欠款
        /// </summary>
        public bool IsOweSale
        {
            get { return isOweSale; }
            set { isOweSale = value; }
        }

        /// <summary>
        /// 构建一个本类的实例
        /// </summary>
        public static FormPay Instance
        {
            get
            {
                // The form is recreated when it has never been built or has been disposed.
                // Disposal follows, for example, closing a form that was shown non-modally.
                if (instance == null || instance.IsDisposed)
                {
                    // This path uses the parameterless constructor and never calls InitSize, so no
                    // settings XML is parsed here; receipt type, pay type and amounts come only
                    // from a later LoadInitXML call.
                    instance = new FormPay();
                    instance.InitFormForSize();
                    instance.InitForm();
                }

                return instance;
            }
        }

        /// <summary>
        /// 是否填充控件
        /// </summary>
        public bool IsFillControl
        {
            get { return isFillControl; }
            set { isFillControl = value; }
        }

        /// <summary>
        /// 收款信息List
        /// </summary>
        public List<DataRow> ListSettle { get { return lstSettle; } }

        /// <summary>
        /// 收款信息List.Count
        /// </summary>
        public int ListSettleCount { get { if (lstSettle != null) { return lstSettle.Count; } return 0; } }
        /// <summary>
        /// Initialised here and never replaced in this part, yet ListSettleCount still checks for
        /// null and reports 0 in that case.
        /// </summary>
        private List<DataRow> lstSettle = new List<DataRow>();

        private bool _isSavingCardMath = false;
        /// <summary>
        /// 储值卡充值收款方式，保存方式加1.
        /// </summary>
        public bool IsSavingCardMath { get { return _isSavingCardMath; } set { _isSavingCardMath = value; } }
        /// <summary>
        /// 储值卡信息 Form传递
        /// </summary>
        public Hashtable GiftTokenCodeForm { get { return objGiftTokenCodeForm; } set { objGiftTokenCodeForm = value; } }

        /// <summary>
        /// 付款给客户的单据DataSet
        /// </summary>
        public DataSet BillData { get { return billData; } }

        /// <summary>
        /// 储值卡信息
        /// </summary>
        private Hashtable objSavingCardForm = new Hashtable();
        public Hashtable ObjSavingCardForm { get { return objSavingCardForm; } set { objSavingCardForm = value; } }

        /// <summary>
        /// 是否原单退货或非原单退货
        /// </summary>
        public bool OldBillOrNotOldBillBack
        {
            get { return IsOldBillOrNotOldBillBack; }
        }

        #endregion

        #region 构造函数

        /// <summary>
        /// 单例 instance 
        /// </summary>
        public static FormPay instance = null;

        public FormPay()
        {

            InitializeComponent();
            this.ApplyUIText();
            // Every money display starts at zero, formatted with the system money format so it
            // matches the amounts shown later.
            labRealMoneyValue.Text = (0).ToString(SysPara.FormatMoney());
            labEffectMoneyValue.Text = ((0).ToString(SysPara.FormatMoney()));
            labOwnMoneyValue.Text = ((0).ToString(SysPara.FormatMoney()));
            txtGatheringMoney.ControlValue = (0).ToString(SysPara.FormatMoney());
            txtAllFactSellMoney.ControlValue = (0).ToString(SysPara.FormatMoney());
            // Captures the designer height before InitFormForSize or InitSize resize the form.
            intDefaultHeight = this.Height;
            // 虚拟键盘输入模式：数字（English = 0,Chinese = 1,Numeric = 2）
            this.KeyboardInputMode = 2;
            // A ReceiveMethod system parameter of exactly 2 switches the form to low rendering;
            // any other value leaves the inherited setting alone.
            if (Tools.GetIntSysPara("ReceiveMethod") == 2)
            {
                IsLowRendering = true;
            }
        }

        /// <summary>
        ///   初始化
        /// </summary>
        public FormPay(Form oMain, string initXml)
            : this()
        {
            // Any exception, such as malformed XML or a failed query, is shown in a message box
            // and ends the constructor early. The fields set before it keep their values, and the
            // three layout calls at the end are skipped.
            try
            {
                XmlDocument oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml(initXml);
                m_sReceiptType = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "单据类型");
                m_sPayType = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "收款类型");
                // Read only when the attribute exists, so a missing IsOtherStore keeps the field's
                // default of false.
                if (oXmlDoc.DocumentElement.HasAttribute("IsOtherStore"))
                {
                    IsForOtherStore = Tools.GetBoolAttribute(oXmlDoc.DocumentElement, "IsOtherStore");
                }
                isAllowStoreCard = Tools.GetIntAttribute(oXmlDoc.DocumentElement, "IsAllowStoreCard");
                isAllowGiftToken = Tools.GetIntAttribute(oXmlDoc.DocumentElement, "IsAllowGiftToken");
                oQuantity = Tools.GetDoubleAttribute(oXmlDoc.DocumentElement, "QuantityTotal");
                strCoRetailVouchID = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "原单ID");
                IsOweSale = Tools.GetBoolAttribute(oXmlDoc.DocumentElement, "IsOweSale");
                // The database is queried only for a non-empty original bill ID; otherwise
                // dOweGatheringMoney keeps its -1 default.
                if (!string.IsNullOrEmpty(strCoRetailVouchID))
                {
                    // Parameterised scalar query; WITH(NOLOCK) lets SQL Server return data that is
                    // not yet committed instead of waiting on locks.
                    object val = SqlAccess.ExecuteScalar(
                        SysPara.ConnectionString, 
                        CommandType.Text,
                        "SELECT flotGatheringMoney FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID", 
                        new UFParameter("@fchrRetailVouchID", DbType.AnsiString, strCoRetailVouchID));
                    // Negated because it is kept as the referenced bill's outstanding amount for a
                    // return: a stored 150.00 becomes -150.00.
                    dOweGatheringMoney = 0 - Tools.GetDblColumnValue(val);
                }
                // This is a substring test on a comma-joined list, not an exact match. An empty
                // pay type also passes, because every string contains the empty string, and is
                // then rewritten to 直接收款.
                if ("原单退货,非原单退货,充值收款".Contains(m_sPayType))
                {
                    // Only a recharge sets IsSavingCardMath to true; nothing in this method sets
                    // it back to false.
                    if (m_sPayType.Equals("充值收款"))
                    {
                        IsSavingCardMath = true;
                    }
                    if ("原单退货,非原单退货".Contains(m_sPayType))
                    {
                        IsOldBillOrNotOldBillBack = true;
                    }
                    else
                    {
                        IsOldBillOrNotOldBillBack = false;
                    }
                    // All three special pay types end up as 直接收款, so the direct-collection block
                    // below also runs for them; IsModelCall records that the form was called this
                    // way.
                    m_sPayType = "直接收款";
                    this.IsModelCall = true;
                }
                TotalOweMoney = Tools.GetDoubleAttribute(oXmlDoc.DocumentElement, "OwnMoney");
                RetailVouchID = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "单据ID");
                // For a return receipt, the captions and the reference template change, the
                // effect-money pair leaves the table, the table shrinks to two columns, and the
                // e-invoice box is hidden.
                if (m_sReceiptType == "退货单")
                {
                    refRetailVouch.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0105;
                    this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0106;
                    labOwnMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0107;
                    labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0108;
                    refRetailVouch.TempalteID = "ReferReturnVouchForPay";
                    tablePanelShow.Controls.Remove(labEffectMoneyText);
                    tablePanelShow.Controls.Remove(labEffectMoneyValue);
                    tablePanelShow.ColumnCount = 2;
                    //退货单不允许开电子发票
                    chbxEInvoice.Visible = false;
                }
                // Direct collection sets bExitWindow and locks the reference control, showing a
                // fixed resource text in place of a chosen bill.
                if (m_sPayType == "直接收款")
                {
                    bExitWindow = true;
                    refRetailVouch.EnableControl = "false";
                    refRetailVouch.TextBox.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0109;
                }

                // The checkbox is hidden when the e-invoice licence flag is false or IseInvoice is
                // 0. Otherwise it is only checked or unchecked and never made visible again, so a
                // return's hidden box stays hidden; it is checked only when IseInvoice is exactly
                // 1.
                if (!Tools.GetBoolSysPara("LicenseInfoEInvoice") || Tools.GetIntSysPara("IseInvoice") == 0)
                {
                    chbxEInvoice.Visible = false;
                }
                else
                {
                    chbxEInvoice.Checked = Tools.GetIntSysPara("IseInvoice") == 1;
                }

                // Order matters: InitFormForSize sets a 555 by 980 client area and a location
                // first, and InitSize runs last, so its 800-wide size and its position are the
                // ones that remain.
                InitFormForSize();
                InitForm();
                InitSize();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// 初始化界面控件大小
        /// </summary>
        public void InitSize()
        {
            // Height is five sixths of the primary working area in integer arithmetic; a
            // 1040-pixel working area gives 866.
            this.Size = new Size(800, Screen.PrimaryScreen.WorkingArea.Height * 5 / 6);

            //主Panel长宽
            this.MainPanel.Size = new Size(800, 400);
            //SettleLayoutPanel容器概念Panel宽度
            if (this.SettleLayoutPanel.Controls.Count > 14)
            {
                this.SettlePanel.Size = new Size(800, 170);
                this.SettleLayoutPanel.Size = new Size(800 - 253, 170);
            }
            else if (this.SettleLayoutPanel.Controls.Count > 7)
            {
                this.SettlePanel.Size = new Size(800, 120);
                this.SettleLayoutPanel.Size = new Size(800, 120);
            }
            else
            {
                this.SettlePanel.Size = new Size(800, 70);
                this.SettleLayoutPanel.Size = new Size(800, 70);
            }

            //配置上摞客户这一行
            this.palHead.Size = new System.Drawing.Size(800 - 253, 54);

            //备注控件长宽
            this.txtMemo.Size = new Size(222, 35);

            // Vertical position is three quarters of the space left under the form; with 1040 and
            // 866 that is (174 * 3) / 4 = 130.
            this.Location = new Point(100, (Screen.PrimaryScreen.WorkingArea.Height - this.Height) * 3 / 4);
			
            //palHead子容器
            palHead.Location = new Point(0, 53);
            // Replaces the palHead size set a few lines above, so the final size is 692 by 43.
            palHead.Size = new Size(800 - 108, 43);
            //palTop放置外欠客户、备注
            palTop.Location = new Point(800 - 437, 0);
            palTop.Size = new Size(372, 43);
            //palTop子容器
            //外柜客户控件在父容器中的位置
            refRetailVouch.Location = new Point(15, 5);
            // Width works out to 372 - 21 - 25 = 326 pixels inside palTop.
            refRetailVouch.Size = new Size(372 - 21 - 25, 21);
            //备注控件在父容器中的位置
            txtMemo.Location = new Point(22, 5);
            // Replaces the memo size set earlier; the final size is 301 by 33.
            txtMemo.Size = new Size(362 - 35 - 26, 33);
            //myGridView的宽度
            myGridView.Width = 800 - 40;
            //放大GridView中的列宽
            foreach (DataGridViewColumn column in myGridView.Columns)
            {
                column.Width += 60;
            }
            // Replaces the 400-pixel height given to MainPanel at the start of this method; the
            // final size is 800 by 200.
            this.MainPanel.Height = 200;

            //下半部分调整
            this.tablePanelShow.Controls.Clear();
            labRealMoneyText.Dock = DockStyle.None;
            labRealMoneyValue.Dock = DockStyle.None;
            labOwnMoneyText.Dock = DockStyle.None;
            labOwnMoneyValue.Dock = DockStyle.None;
            labEffectMoneyText.Dock = DockStyle.None;
            labEffectMoneyValue.Dock = DockStyle.None;
            BottomPanel.Controls.Add(labRealMoneyText);
            BottomPanel.Controls.Add(labRealMoneyValue);
            BottomPanel.Controls.Add(labOwnMoneyText);
            BottomPanel.Controls.Add(labOwnMoneyValue);
            // For a return receipt these two labels were already removed from the table, but they
            // are still added here and are hidden just below.
            BottomPanel.Controls.Add(labEffectMoneyText);
            BottomPanel.Controls.Add(labEffectMoneyValue);
            tablePanelShow.Hide();
            this.labOwnMoneyText.Location = new Point(10, 15);
            this.labOwnMoneyText.Size = new Size(100, 50);
            this.labOwnMoneyValue.Location = new Point(90, 15);
            this.labOwnMoneyValue.Size = new Size(160, 50);
            // The outstanding amount is drawn in orange to set it apart from the other figures.
            this.labOwnMoneyValue.ForeColor = System.Drawing.Color.FromArgb(254, 151, 17);
            this.labRealMoneyText.Location = new Point(255, 15);
            this.labRealMoneyText.Size = new Size(100, 50);
            this.labRealMoneyValue.Location = new Point(336, 15);
            this.labRealMoneyValue.Size = new Size(160, 50);
            this.labEffectMoneyText.Location = new Point(7, 75);
            this.labEffectMoneyText.Size = new Size(80, 129);
            this.labEffectMoneyValue.Location = new Point(338, 75);
            this.labEffectMoneyValue.Size = new Size(160, 129);
            
            //退货单的时候不需要这俩货
            if (m_sReceiptType == "退货单")
            {
                this.labEffectMoneyText.Visible = false;
                this.labEffectMoneyValue.Visible = false;
            }

            // Bank and cancel buttons stack at x = 536, and the tall confirm button sits at x =
            // 642, filling both rows.
            this.btnBank.Location = new System.Drawing.Point(800 - 264, 25);
            this.btnBank.Size = new Size(96, 40);
            this.btnCancel.Location = new Point(800 - 264, 75);
            this.btnCancel.Size = new Size(96, 40);
            this.btnConfirm.Location = new System.Drawing.Point(800 - 158, 25);
            this.btnConfirm.Size = new Size(151, 90);
            chbxEInvoice.Location = new Point(800 - 264, -4);
            // Planned shipment time and total sale amount take refRetailVouch's width and X, but
            // keep their own Y.
            this.txtPlanShipmentDateTiem.Size = this.refRetailVouch.Size;
            this.txtPlanShipmentDateTiem.Location = new System.Drawing.Point(this.refRetailVouch.Location.X, this.txtPlanShipmentDateTiem.Location.Y);
            this.txtAllFactSellMoney.Size = this.refRetailVouch.Size;
            this.txtAllFactSellMoney.Location = new System.Drawing.Point(this.refRetailVouch.Location.X, this.txtAllFactSellMoney.Location.Y);
            this.txtShipmentDate.Size = this.txtMemo.Size;
            // txtMemo lies inside palTop, so its X is relative; adding palTop's X (363 + 22 = 385)
            // aligns these fields with it in form coordinates.
            this.txtShipmentDate.Location = new System.Drawing.Point(palTop.Location.X + this.txtMemo.Location.X, this.txtShipmentDate.Location.Y);
            this.txtGatheringMoney.Size = this.txtMemo.Size;
            this.txtGatheringMoney.Location = new System.Drawing.Point(palTop.Location.X + this.txtMemo.Location.X, this.txtGatheringMoney.Location.Y);
        }

        /// <summary>
        /// 加载初始化xml参数
        /// </summary>
        public void LoadInitXML(string initXml)
        {
            // Parses the same attributes as the XML constructor but does no layout, hides the
            // e-invoice box for a negative amount, and logs the two e-invoice parameters. Flags
            // set only on some paths, such as IsForOtherStore, IsSavingCardMath,
            // IsOldBillOrNotOldBillBack and IsModelCall, are not reset, so a reused Instance keeps
            // them from an earlier call.
            try
            {
                XmlDocument oXmlDoc = new XmlDocument();
                oXmlDoc.LoadXml(initXml);
                m_sReceiptType = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "单据类型");
                m_sPayType = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "收款类型");
                if (oXmlDoc.DocumentElement.HasAttribute("IsOtherStore"))
                {
                    IsForOtherStore = Tools.GetBoolAttribute(oXmlDoc.DocumentElement, "IsOtherStore");
                }
                isAllowStoreCard = Tools.GetIntAttribute(oXmlDoc.DocumentElement, "IsAllowStoreCard");
                isAllowGiftToken = Tools.GetIntAttribute(oXmlDoc.DocumentElement, "IsAllowGiftToken");
                oQuantity = Tools.GetDoubleAttribute(oXmlDoc.DocumentElement, "QuantityTotal");
                strCoRetailVouchID = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "原单ID");
                IsOweSale = Tools.GetBoolAttribute(oXmlDoc.DocumentElement, "IsOweSale");
                if (!string.IsNullOrEmpty(strCoRetailVouchID))
                {
                    object val = SqlAccess.ExecuteScalar(SysPara.ConnectionString,
                                                         CommandType.Text,
                                                         "SELECT flotGatheringMoney FROM RetailVouch WITH(NOLOCK) WHERE fchrRetailVouchID=@fchrRetailVouchID",
                                                         new UFParameter("@fchrRetailVouchID", DbType.AnsiString, strCoRetailVouchID));
                    dOweGatheringMoney = 0 - Tools.GetDblColumnValue(val);
                }
                // Same substring test as in the constructor: an empty pay type also matches and
                // becomes 直接收款.
                if ("原单退货,非原单退货,充值收款".Contains(m_sPayType))
                {
                    //设置充值收款方式为保存储值卡加钱。
                    if (m_sPayType.Equals("充值收款"))
                    {
                        IsSavingCardMath = true;
                    }
                    if ("原单退货,非原单退货".Contains(m_sPayType))
                    {
                        IsOldBillOrNotOldBillBack = true;
                    }
                    else
                    {
                        IsOldBillOrNotOldBillBack = false;
                    }
                    m_sPayType = "直接收款";
                    this.IsModelCall = true;
                }
                TotalOweMoney = Tools.GetDoubleAttribute(oXmlDoc.DocumentElement, "OwnMoney");

                // 退款时需把发票功能隐藏掉
                if (TotalOweMoney < 0)
                {
                    chbxEInvoice.Visible = false;
                }
                // 需根据系统参数来确定开关状态
                if (!Tools.GetBoolSysPara("LicenseInfoEInvoice") || Tools.GetIntSysPara("IseInvoice") == 0)
                {
                    chbxEInvoice.Visible = false;
                }
                else
                {
                    chbxEInvoice.Checked = Tools.GetIntSysPara("IseInvoice") == 1;
                }
                // Both parameter values are written to the log to help trace why the e-invoice box
                // was shown or hidden.
                Logger.WriteLine("LicenseInfoEInvoice " + Tools.GetBoolSysPara("LicenseInfoEInvoice"));
                Logger.WriteLine("IseInvoice" + Tools.GetIntSysPara("IseInvoice"));

                RetailVouchID = Tools.GetStringAttribute(oXmlDoc.DocumentElement, "单据ID");
                // Unlike the constructor, this return-receipt branch leaves the e-invoice box
                // alone; in that case only the amount and system-parameter checks above decide it.
                if (m_sReceiptType == "退货单")
                {
                    refRetailVouch.Caption = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0105;
                    this.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0106;
                    labOwnMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0107;
                    labRealMoneyText.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0108;
                    refRetailVouch.TempalteID = "ReferReturnVouchForPay";
                    tablePanelShow.Controls.Remove(labEffectMoneyText);
                    tablePanelShow.Controls.Remove(labEffectMoneyValue);
                    tablePanelShow.ColumnCount = 2;
                }
                if (m_sPayType == "直接收款")
                {
                    bExitWindow = true;
                    refRetailVouch.EnableControl = "false";
                    refRetailVouch.TextBox.Text = UFIDA_Retail_GatheringReceipt.RES_STR_INFO_0109;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// 重新点击当前结算方式按钮
        /// </summary>
        public void RefreshSettleData()
        {
            // A button matches when its text contains '(' and the part before the first '(' equals
            // strSettleName; text "Cash(F2)" matches the name "Cash". Every matching button is
            // clicked, and texts without '(' never match.
            if (this.SettleLayoutPanel.Controls.Count > 0)
            {
                foreach (Control control in this.SettleLayoutPanel.Controls)
                {
                    string[] arr = control.Text.Split('(');
                    if (arr.Length > 1 && arr[0] == strSettleName)
                    {
                        UButton uBtnSettle = control as UButton;
                        uBtnSettle.PerformClick();
                    }
                }
            }
        }

        /// <summary>
        /// 标记储值卡结算方式按钮使用过减去可付金额
        /// </summary>
        public void StoredCardSettleData()
        {
            // Unlike RefreshSettleData, this matches 储值卡 anywhere in the button text and clicks
            // every button that contains it.
            if (this.SettleLayoutPanel.Controls.Count > 0)
            {
                foreach (Control control in this.SettleLayoutPanel.Controls)
                {
                    if (control.Text.Contains("储值卡"))
                    {
                        UButton uBtnSettle = control as UButton;
                        uBtnSettle.PerformClick();
                    }
                }
            }
        }

        #endregion

        #region 公共属性/变量
        /// <summary>
        /// 获得图片
        /// </summary>
        public Image getImage(string ImageName)
        {
            // Each call builds a new Bitmap that the caller owns; a Bitmap loaded from a file
            // keeps that file open until it is disposed. A startup folder at a drive root has no
            // parent, so DirInfo.Parent is null there.
            DirectoryInfo DirInfo = new DirectoryInfo(Application.StartupPath);
            // Images are read from an Images folder next to the startup folder, not inside it; a
            // missing file makes the Bitmap constructor throw. The path is joined for the platform,
            // since GDI+ opens the file itself and takes no backslashes outside Windows.
            string strPath = Path.Combine(Path.Combine(DirInfo.Parent.FullName, "Images"), ImageName);
            Image image = new Bitmap(strPath);
            return image;
        }

        /// <summary>
        /// 初始化窗体位置和大小
        /// </summary>
        protected void InitFormForSize()
        {
            // The location is computed from the width before ClientSize changes it, so the form's
            // left edge is placed for the old width and it sits at the top of the screen.
            this.Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - this.Width, 0);
            this.ClientSize = new Size(555, 980);
        }

        /// <summary>
        /// Virtual, so a derived form can replace this; here the ContentClear event only leads to
        /// ClearVar.
        /// </summary>
        protected virtual void refRetailVouch_ContentClear(object sender, gerenalEventAgrs e)
        {
            ClearVar();
        }

        #endregion
    }
}
