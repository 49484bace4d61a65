/*
 * Runs a modal scene-discount dialog for one receipt line or, in its fourth mode, for the whole
 * receipt. The caller puts an ArrayList in Tag holding the item model, the discount-info model and
 * an XML attribute string, and Load fills the numeric boxes from it. The operator then enters a
 * rate, a unit price, a line amount or a receipt total, and the Leave handlers recompute the other
 * figures at once. OK runs a Count* method that checks the entry against the logged-in operator's
 * limits (a Validate* method, then its ValidateMax* partner) and, if that fails, lets another
 * operator authorise it through ShowOtherOperator. On success the result goes back into Tag as a
 * Data XML string with blnOK true, and the chosen mode is saved to the settings file at
 * SceneTypePath. Two numberings run side by side: GetDiscountType gives the radio index (0 rate, 1
 * price, 2 line amount, 3 whole receipt), while m_InputDiscountType and m_type use 2 rate, 1
 * price, 3 line amount, 4 whole receipt.
 */
using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.IO;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmInputDiscount : UFIDA.Retail.Components.UFormBase
    {
        #region  定义
        /// <summary>
        /// Filled from the DiscountType attribute in Load and exposed through DiscountType; the
        /// mode the dialog actually computes with is held in m_InputDiscountType, not here.
        /// </summary>
        private int m_DiscountType = 0;
        /// <summary>
        /// Holds the incoming discountRate from the caller's XML; btnOK_Click overwrites it with
        /// m_LocaleRate before building the result, and CountWholeDiscount sets it from the rate
        /// box.
        /// </summary>
        private double m_discountrate = 0;
        /// <summary>
        /// Receives a copy of the incoming rate in Load.
        /// </summary>
        private double m_Maxdiscountrate = 0.00;
        private double m_LocaleRate = 0;
        private double m_discount = 0;
        /// <summary>
        /// Discounted line amount: price times quantity in rate and price modes, or the typed value
        /// in line-amount mode; reported as Money in the result unless the whole-receipt mode is
        /// active.
        /// </summary>
        private double m_Money = 0;
        private double m_Quantity = 0;
        /// <summary>
        /// Discounted unit price, recalculated by every CountAfter* method and read back by the
        /// Price property when the result XML is built.
        /// </summary>
        private double m_Price = 0;
        /// <summary>
        /// Amount taken off by the discount. CountAfterDiscountRate and CountAfterDiscountMoney
        /// store the line total (60 - 51 = 9), but CountAfterDiscountPrice divides it by quantity,
        /// so there it holds a per-unit figure.
        /// </summary>
        private double m_LocaleMoney = 0;
        /// <summary>
        /// Unit price before the scene discount and the base of every rate check; Load sets it to
        /// QuotePrice, or QuotePrice × DiscountCardRate / 100 when CanDiscountCard is true (50 × 90
        /// / 100 = 45).
        /// </summary>
        private double m_UnLocalePrice = 0;
        /// <summary>
        /// Quantity × m_UnLocalePrice, the line amount before the scene discount;
        /// CountAfterDiscountRate subtracts the new amount from it.
        /// </summary>
        private double m_UnLocaleMoney = 0;
        /// <summary>
        /// Active input mode in the second numbering: 1 price, 2 rate, 3 line amount, 4 whole
        /// receipt. It is set by rdDiscountType_CheckedChanged and dispatched on by btnOK_Click.
        /// </summary>
        private int m_InputDiscountType = 0;
        private double m_QuotePrice = 0;
        /// <summary>
        /// Card rate percentage applied to QuotePrice only when m_CanDiscountCard is true.
        /// </summary>
        private double m_DiscountCardRate = 0;
        private bool m_CanDiscountCard = false;
        /// <summary>
        /// 100 means no whole-receipt rate has been computed. txtDiscount_Leave sets it in
        /// whole-receipt mode and CountAfterDiscountMoney sets it in line-amount mode; btnOK_Click
        /// reports it instead of discountrate whenever it differs from 100.
        /// </summary>
        private double wholeDisountRate = 100;
        /// <summary>
        /// Receipt total read from the caller's XML; whole-receipt mode shows it as the starting
        /// figure and divides the entered total by it to get a rate.
        /// </summary>
        private double FactSellMoneyTotal = 0;

        /// <summary>
        /// The three m_default* fields keep the last accepted price, amount and rate; invalid or
        /// rejected entries are replaced with these values.
        /// </summary>
        private double m_defaultPrice = 0;
        private double m_defaultMoney = 0;
        private double m_defaultRate = 0;

        /// <summary>
        /// Path of the settings XML whose 现场折扣 node Load reads for the starting mode and
        /// btnOK_Click rewrites with the confirmed mode.
        /// </summary>
        private string SceneTypePath = "";
        /// <summary>
        /// Copy of m_InputDiscountType taken only when OK is pressed, so LocaleType reads 0 until a
        /// discount has gone through the OK path.
        /// </summary>
        private int m_type = 0;

        /// <summary>
        /// Both models are replaced in Load by the first two entries of the ArrayList the caller
        /// passes in Tag.
        /// </summary>
        private UFIDA.Retail.Discount.ModelItem objMdlItem = new UFIDA.Retail.Discount.ModelItem();
        private UFIDA.Retail.Discount.ModelDiscountInfo objMdlDisInfo = new UFIDA.Retail.Discount.ModelDiscountInfo ();

        /// <summary>
        /// The copy is taken in Load; SetSourceData writes it back into the item rows cell by cell.
        /// </summary>
        System.Data.DataTable objSTable = new System.Data.DataTable();// 保存最源始数据，便于最后返回原始数值

        /// <summary>
        /// Set true only by a successful btnOK_Click; Cancel and Escape set it false before
        /// closing.
        /// </summary>
        private bool m_blnOK = false;
        public bool blnOK
        {
            get { return m_blnOK; }
            set { m_blnOK = value; }
        }

        /// <summary>
        /// Name of the operator who authorised an over-limit discount, set by ShowOtherOperator;
        /// written as OtherOperator in the result, empty when no one was asked.
        /// </summary>
        private string m_OtherOperator;

        /// <summary>
        /// After OK this holds the discounted line amount; in whole-receipt mode the result XML
        /// carries the typed total instead.
        /// </summary>
        public double Money
        {
            get { return m_Money; }
            set { m_Money = value; }
        }

        public int DiscountType
        {
            get { return m_DiscountType; }
            set { m_DiscountType = value; }
        }

        /// <summary>
        /// Base price from the caller's XML; Load turns it into m_UnLocalePrice, applying the card
        /// rate when enabled.
        /// </summary>
        public double QuotePrice
        {
            get { return m_QuotePrice; }
            set { m_QuotePrice = value; }
        }

        /// <summary>
        /// Read-only view of m_type, the input mode confirmed by the last successful OK (1 price, 2
        /// rate, 3 line amount, 4 whole receipt).
        /// </summary>
        public int LocaleType
        {
            get { return m_type; }
        }

        /// <summary>
        /// Load does not read this from the XML, so it must be set before the form loads for the
        /// card rate to reduce the base price.
        /// </summary>
        public bool CanDiscountCard
        {
            get { return m_CanDiscountCard; }
            set { m_CanDiscountCard = value; }
        }

        public double DiscountCardRate
        {
            get { return m_DiscountCardRate; }
            set { m_DiscountCardRate = value; }
        }

        /// <summary>
        /// Line quantity from the caller's XML; the amount and price conversions multiply or divide
        /// by it.
        /// </summary>
        public double Quantity
        {
            get { return m_Quantity; }
            set { m_Quantity = value; }
        }

        public double Price
        {
            get { return m_Price; }
            set { m_Price = value; }
        }

        public string OtherOperator
        {
            get { return m_OtherOperator; }
            set { m_OtherOperator = value; }
        }

        public double LocaleMoney
        {
            get { return m_LocaleMoney; }
            set { m_LocaleMoney = value; }
        }

        /// <summary>
        /// Overwritten with m_LocaleRate when OK succeeds, so after closing it carries the
        /// confirmed rate.
        /// </summary>
        public double discountrate
        {
            get { return m_discountrate; }
            set { m_discountrate = value; }
        }

        public double discount
        {
            get { return m_discount; }
            set { m_discount = value; }
        }

        #endregion

        #region  方法

        /// <summary>
        /// The constructor builds the designer controls first, then replaces their texts with
        /// resource strings, then skins the three bottom buttons; tooltips are copied from the
        /// final captions last.
        /// </summary>
        public frmInputDiscount()
        {
            InitializeComponent();
            this.ApplyUIText();
            // SetBtnStyle sizes each button to its background image, which is why btnSelectAll's
            // width is set again below.
            SetBtnStyle(ref btnCancel1, "", "formBtn.png",
            "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.btnCancel1.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnCancel1.BackColor = Color.Transparent;
            SetBtnStyle(ref btnOK1, "", "formBtn.png",
            "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.btnOK1.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnOK1.BackColor = Color.Transparent;

            SetBtnStyle(ref btnSelectAll, "", "formBtn.png",
            "formBtn_a.png", Color.FromArgb(33, 108, 175));
            this.btnSelectAll.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnSelectAll.BackColor = Color.Transparent;
            // Applied after SetBtnStyle so the select-all button is 200 wide whatever the image
            // size.
            this.btnSelectAll.Width = 200;
            // Must run after ApplyUIText so the tooltips show the localized captions.
            ResetToolTips();
        }
        /// <summary>
        /// The current operator's name and discount permission, read in Load from system
        /// parameters. curDiscountType 0 makes every Validate* method fail, 1 means rate limits
        /// apply and other values mean amount limits apply.
        /// </summary>
        private string curOperator;
        private int curDiscountType;
        private double curDiscountRate;
        private double curDiscount;

        /// <summary>
        /// Exposes the checkbox's ControlValue string, which btnOK_Click writes as the SelectAll
        /// attribute of the result.
        /// </summary>
        public string SelectAll
        {
            get { return this.chkSelectAll.ControlValue; }
        }
        /// <summary>
        /// Set from IsBackItem in the caller's XML. When true, Load keeps the whole-receipt mode
        /// out, and the arrow keys cycle over only the first three modes.
        /// </summary>
        private bool isBackItem = false;
        /// <summary>
        /// Load requires Tag to hold an ArrayList whose first item is the item model, second the
        /// discount-info model and third an XML string; a different layout fails on the casts or
        /// indexing below.
        /// </summary>
        private void frmInputDiscount_Load(object sender, EventArgs e)
        {
            ArrayList PrarmList = new ArrayList();
            PrarmList = this.Tag as ArrayList;

            // The item rows are copied to objSTable right after this, before any discount changes
            // them.
            objMdlItem = PrarmList[0] as UFIDA.Retail.Discount.ModelItem;

            //****最原始的数据 为了取消这些操作后得到的数据重新才会原始数据计算****
            objSTable = (objMdlItem.ItemData as System.Data.DataTable).Copy();

            // The discount-info model supplies the special-item rule used by WholeDiscountMoney.
            objMdlDisInfo = PrarmList[1] as UFIDA.Retail.Discount.ModelDiscountInfo;

            // An empty string skips the attribute parsing, leaving every price, quantity and flag
            // at its default.
            string strMemory = PrarmList[2].ToString();

            // Price, amount and total boxes are limited to 10 characters, overriding the
            // designer's 22; the rate box keeps 22.
            this.txtPrice.TextMaxLen = "10";
            this.txtMoney.TextMaxLen = "10";
            this.txtDiscount.TextMaxLen = "10";

            bool IsSalesPromotion = false;
            bool IsSalesPromotionGroupExecuteState = false;

            if (strMemory.Equals(""))
            {

            }
            else
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                // Every attribute read below must be present on the root element; a missing one
                // makes .Value throw, and this part is not inside the try block further down.
                xmlDoc.LoadXml(strMemory);
                XmlNode node = xmlDoc.DocumentElement;

                this.Money = Tools.GetDblColumnValue(node.Attributes["Money"].Value);
                this.DiscountType = Tools.GetIntColumnValue(node.Attributes["DiscountType"].Value);
                this.discountrate = Tools.GetDblColumnValue(node.Attributes["discountRate"].Value);
                this.Quantity = Tools.GetDblColumnValue(node.Attributes["Quantity"].Value);
                this.Price = Tools.GetDblColumnValue(node.Attributes["Price"].Value);
                this.QuotePrice = Tools.GetDblColumnValue(node.Attributes["QuotePrice"].Value);

                this.SceneTypePath = Tools.GetStringColumnValue(node.Attributes["SceneTypePath"].Value);
                this.DiscountCardRate = Tools.GetDblColumnValue(node.Attributes["DiscountCardRate"].Value);
                this.FactSellMoneyTotal = Tools.GetDblColumnValue(node.Attributes["FactSellMoneyTotal"].Value);
                IsSalesPromotion = Tools.GetBoolColumnValue(node.Attributes["IsSalesPromotion"].Value);
                isBackItem = Tools.GetBoolColumnValue(node.Attributes["IsBackItem"].Value);
                IsSalesPromotionGroupExecuteState = Tools.GetBoolColumnValue(node.Attributes["IsSalesPromotionGroupExecuteState"].Value);

                // Tag is emptied once its inputs are read, so only a successful OK leaves a result
                // string in it.
                this.Tag = "";
            }


            #region 金额、实销价的精度
            // Price and amount boxes take their decimal formats from system parameters, which the
            // conversions below also use for rounding.
            this.txtDiscount.Format = SysPara.FormatPrice();
            this.txtMoney.Format = SysPara.FormatMoney();
            this.txtPrice.Format = SysPara.FormatPrice();
            #endregion

            this.m_Maxdiscountrate = m_discountrate;

            // Card pricing applies only when CanDiscountCard was set before Load; m_QuotePrice and
            // m_DiscountCardRate come from the XML just parsed.
            if (this.m_CanDiscountCard)
                this.m_UnLocalePrice = this.m_QuotePrice * this.m_DiscountCardRate / 100;
            else
                this.m_UnLocalePrice = this.m_QuotePrice;

            this.m_UnLocaleMoney = m_Quantity * m_UnLocalePrice;

            // All four boxes start at the undiscounted figures, with the rate at 100.
            this.txtMoney.ControlValue = m_UnLocaleMoney.ToString(SysPara.FormatMoney());
            this.txtDiscountRate.ControlValue = "100";
            this.txtDiscount.ControlValue = m_UnLocalePrice.ToString(SysPara.FormatPrice());
            this.txtPrice.ControlValue = m_UnLocalePrice.ToString(SysPara.FormatPrice());

            // Price mode (1) is the starting state, used unchanged if the settings file cannot be
            // read or names an unknown mode.
            this.m_InputDiscountType = 1;
            this.txtDiscount.EnableControl = "true";
            this.txtPrice.EnableControl = "false";
            this.txtDiscountRate.EnableControl = "false";
            this.txtMoney.EnableControl = "false";
            this.m_defaultRate = 100;
            // The defaults start at the undiscounted values, so an invalid first entry restores
            // the original price and amount.
            this.m_defaultPrice = this.m_UnLocalePrice;
            this.m_defaultMoney = this.m_UnLocaleMoney;

            // The "all rows" checkbox stays disabled until a radio handler finds a rate-type
            // permission.
            this.chkSelectAll.EnableControl = "false";

            //读权限系统参数
            this.curOperator = Tools.GetStringSysPara("操作员名称");
            // These four values are the logged-in operator's permission that every Count* method
            // passes to its validator.
            this.curDiscountType = Tools.GetIntSysPara("fintDiscountType");
            this.curDiscountRate = Tools.GetDblSysPara("fintDiscountRatio");
            this.curDiscount = Tools.GetDblSysPara("fintDiscountSum");

            //读折扣权限参数XML,并设置当前折扣选择方式
            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                // Any exception from here on, such as a missing file or node, is swallowed by the
                // catch below, leaving the price mode set above.
                xmlDoc.Load(this.SceneTypePath);
                XmlNode xmlParent = xmlDoc.SelectSingleNode("Root/折扣");
                string strNodeValue = xmlParent.SelectSingleNode("现场折扣").Attributes["选择方式"].Value;

                //如果isBackItem退货为真，则默认按实销金额折扣，且整单折扣不可用
                if (this.isBackItem == true && strNodeValue == "3")
                {
                    strNodeValue = "0";
                }
                //如果是退货都不应该进行整单折扣
                if (this.isBackItem == true)
                {
                    // Both the hidden radio and its visible button are disabled, so the
                    // whole-receipt mode cannot be picked by mouse.
                    this.rdWholeDiscount.Enabled = false;
                    this.btnWholeDiscount.Enabled = false;
                }
                // A promotion line is always forced into whole-receipt mode, applied after the
                // return-line rules.
                if (IsSalesPromotion)
                {
                    strNodeValue = "3";
                }

                // Setting a radio's Checked fires rdDiscountType_CheckedChanged, which switches
                // input mode, enables boxes and moves focus; an unknown value leaves the price
                // mode.
                switch (strNodeValue)
                {
                    case "0":
                        this.rdDiscountRate.Checked = true;
                        // This runs after the radio handler, so the saved 是整单折扣 flag is applied to
                        // the checkbox only after the mode switch.
                        if (this.chkSelectAll.Enabled)
                        {
                            this.chkSelectAll.Checked = Tools.GetBoolColumnValue(xmlParent.SelectSingleNode("现场折扣").Attributes["是整单折扣"].Value);
                        }
                        else
                        {
                            this.chkSelectAll.Checked = false;
                        }
                        break;
                    case "1":
                        this.rdDiscountPrice.Checked = true;
                        break;
                    case "2":
                        this.rdDiscountMoney.Checked = true;
                        break;
                    case "3":
                        this.rdWholeDiscount.Checked = true;
                        break;
                    default:
                        break;
                }
                //如果处于促销组折扣保护的状态
                if (IsSalesPromotionGroupExecuteState == true)
                {
                    //整单折扣不可用
                    this.btnWholeDiscount.Enabled = false;
                    // Clicking the rate button goes through button1_Click, so the rate mode
                    // replaces whatever mode was picked above.
                    btnDiscountRate.PerformClick();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Maps the checked radio to the first numbering: 0 rate, 1 price, 2 line amount, 3 whole
        /// receipt; with no radio checked it also returns 0.
        /// </summary>
        private int GetDiscountType()
        {
            if (this.rdDiscountRate.Checked)
                return 0;
            if (this.rdDiscountPrice.Checked)
                return 1;
            if (this.rdDiscountMoney.Checked)
                return 2;
            if (rdWholeDiscount.Checked)
                return 3;

            return 0;

        }

        /// <summary>
        /// Closes without touching Tag, so the caller sees blnOK false.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.blnOK = false;
            this.Close();
        }

        /// <summary>
        /// Validates and applies the entry for the active mode, then publishes the result. Each
        /// Count* method may show prompts and the authorisation dialog before returning.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            bool blnDiscount = false;
            // Dispatches on m_InputDiscountType and records the same number in m_type; an unknown
            // mode leaves blnDiscount false, so nothing happens.
            switch (this.m_InputDiscountType)
            {
                case 1:
                    blnDiscount = this.CountDiscountPrice();
                    this.m_type = 1;
                    break;
                case 2:
                    blnDiscount = this.CountDiscountRate();
                    this.m_type = 2;
                    break;
                case 3:
                    blnDiscount = this.CountDiscountMoney();
                    this.m_type = 3;
                    break;
                case 4:
                    blnDiscount = this.CountWholeDiscount();
                    this.m_type = 4;
                    break;
                default:
                    break;
            }

            if (blnDiscount)
            {
                // From here on the dialog counts as confirmed, even if saving the settings below
                // fails.
                this.discountrate = this.m_LocaleRate;
                this.blnOK = true;

                StringBuilder sb = new StringBuilder();
                sb.Append("<Data  ");
                // A computed whole-receipt or line-amount rate wins over the line rate when it is
                // not 100; an entry of exactly 100 falls back to discountrate.
                if (wholeDisountRate != 100)
                {
                    sb.Append(" discountRate='" + wholeDisountRate + "' ");
                }
                else
                {
                    sb.Append(" discountRate='" + discountrate + "' ");
                }

                // A null OtherOperator, meaning no authorisation took place, is written as an
                // empty attribute.
                if (OtherOperator == null)
                    sb.Append(" OtherOperator='' ");
                else
                    sb.Append(" OtherOperator='" + OtherOperator + "' ");

                // In whole-receipt mode the amount is the typed receipt total taken from the entry
                // box text; otherwise it is the line amount from the Money property.
                if (this.rdWholeDiscount.Checked == true)
                {
                    sb.Append(" Money='" + this.txtDiscount.TextBox.Text.Trim() + "' ");
                }
                else
                {
                    sb.Append(" Money='" + this.Money.ToString() + "' ");
                }
                sb.Append(" Price='" + this.Price.ToString() + "' ");
                // The value written here is the checkbox's ControlValue, the same string the
                // SelectAll property returns.
                sb.Append(" SelectAll='" + SelectAll + "' ");
                // SelectType uses the radio index (0 to 3), not m_type; callers reading the result
                // must tell the two apart.
                sb.Append(" SelectType='" + GetDiscountType().ToString() + "'> ");

                sb.Append(" </Data> ");

                // The caller reads the result from Tag as this XML string after the dialog closes.
                this.Tag = sb.ToString();

                //写权限折扣XML

                try
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.XmlResolver = null;
                    xmlDoc.Load(this.SceneTypePath);
                    XmlNode xmlParent = xmlDoc.SelectSingleNode("Root/折扣");
                    // Saves the confirmed mode so the next dialog starts in it; only the rate mode
                    // keeps the "all rows" flag, and every other mode stores False.
                    switch (GetDiscountType().ToString())
                    {
                        case "0":
                            xmlParent.SelectSingleNode("现场折扣").Attributes["选择方式"].Value = "0";
                            xmlParent.SelectSingleNode("现场折扣").Attributes["是整单折扣"].Value = this.chkSelectAll.Checked.ToString();
                            break;
                        case "1":
                            xmlParent.SelectSingleNode("现场折扣").Attributes["选择方式"].Value = "1";
                            xmlParent.SelectSingleNode("现场折扣").Attributes["是整单折扣"].Value = "False";
                            break;
                        case "2":
                            xmlParent.SelectSingleNode("现场折扣").Attributes["选择方式"].Value = "2";
                            xmlParent.SelectSingleNode("现场折扣").Attributes["是整单折扣"].Value = "False";
                            break;
                        case "3":
                            xmlParent.SelectSingleNode("现场折扣").Attributes["选择方式"].Value = "3";
                            xmlParent.SelectSingleNode("现场折扣").Attributes["是整单折扣"].Value = "False";
                            break;
                        default:
                            break;
                    }
                    // Writes the changed settings back to the same path read in Load.
                    xmlDoc.Save(this.SceneTypePath);
                }
                catch (Exception ex)
                {
                    // On failure the error is logged and the method returns before Close, so the
                    // dialog stays open with blnOK and Tag already set.
                    Logger.WriteLine("现场折扣错误：" + ex.ToString());
                    return;
                }

                this.Close();

            }
        }

        /// <summary>
        /// Key value 27 is Escape, which behaves like Cancel.
        /// </summary>
        private void frmInputDiscount_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyValue == 27)
            {
                this.blnOK = false;
                this.Close();
            }
        }

        /// <summary>
        /// Left and Right cycle through the modes with wrap-around instead of reaching the focused
        /// control. Example: on a return line in mode 2, Right gives 3 &gt; 2, so it wraps to 0.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // keyData.ToString() equals "Left" or "Right" only with no modifier keys; Shift+Left
            // yields "Left, Shift" and goes to the base handler.
            string strKeyDate = keyData.ToString();
            int intCurrRadio = this.GetDiscountType();
            // The highest reachable index is 3, or 2 for a return line where the whole-receipt
            // mode is excluded.
            int intCount = 3;
            if (this.isBackItem == true)
            {
                intCount = 2;
            }

            if (strKeyDate.Equals("Left") && intCurrRadio - 1 >= 0)
            {
                intCurrRadio -= 1;
                this.SetRadioButton(intCurrRadio);
                return true;
            }
            else if (strKeyDate.Equals("Left") && intCurrRadio - 1 < 0)
            {
                // Left from the first mode wraps to the last allowed one: 3, or 2 on a return
                // line.
                intCurrRadio = 3;
                if (this.isBackItem == true)
                {
                    intCurrRadio = 2;
                }
                this.SetRadioButton(intCurrRadio);
                return true;
            }
            else if (strKeyDate.Equals("Right") && intCurrRadio + 1 <= intCount)
            {
                intCurrRadio += 1;
                this.SetRadioButton(intCurrRadio);
                return true;
            }
            else if (strKeyDate.Equals("Right") && intCurrRadio + 1 > intCount)
            {
                // Right past the last allowed mode wraps back to the rate mode.
                intCurrRadio = 0;
                this.SetRadioButton(intCurrRadio);
                return true;
            }
            // Any other key keeps its normal processing.
            return base.ProcessCmdKey(ref msg, keyData);
        }
        /// <summary>
        /// Checks the radio for the given index, which fires rdDiscountType_CheckedChanged; since
        /// all four radios share one panel, the previous one is cleared. Indexes outside 0 to 3 do
        /// nothing.
        /// </summary>
        private void SetRadioButton(int i)
        {
            switch (i)
            {
                case 0:
                    this.rdDiscountRate.Checked = true;
                    break;
                case 1:
                    this.rdDiscountPrice.Checked = true;
                    break;
                case 2:
                    this.rdDiscountMoney.Checked = true;
                    break;
                case 3:
                    this.rdWholeDiscount.Checked = true ;
                    break;
                default:
                    break;
            }
        }

        private void cboDiscountType_SelectedIndexChanged(object sender, Components.gerenalEventAgrs e)
        {

        }

        /// <summary>
        /// 校验输入的折扣率是否在折扣权限范围内，超出时给出允许的折扣率
        /// </summary>
        private bool ValidateDiscountRate(int newDiscountType, double newDiscountRate, double newDiscount,
            out double myDiscountRate, out string strDesc, out string strInfo, double maxDiscountRate, double maxDiscountMoney, double minDiscountMoney)
        {

            // Type 0 means the operator has no discount permission, so the check fails outright
            // and ShowOtherOperator will ask for authorisation.
            if (newDiscountType == 0)
            {
                strDesc = "";
                myDiscountRate = 0;
                strInfo = "";
                return false;
            }
            bool blnRes = true;
            strDesc = "";
            strInfo = "";

            // The box value is reparsed and written back with two decimals, so the figure shown is
            // exactly the one checked.
            m_LocaleRate = System.Convert.ToDouble(this.txtDiscountRate.ControlValue);
            this.txtDiscountRate.ControlValue = this.m_LocaleRate.ToString("#0.00");
            myDiscountRate = 0;
            // When staff management is on, the permission is tightened to the system limits first:
            // a higher minimum rate and a lower maximum amount.
            GetRealDiscount(ref newDiscountRate, ref newDiscount);

            // Type 1 permissions are a minimum rate: an entered rate of 70 against a minimum of 80
            // fails and suggests 80.
            if (newDiscountType == 1)
            {

                if (this.m_LocaleRate < newDiscountRate)
                {
                    blnRes = false;
                    myDiscountRate = newDiscountRate;
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0088, myDiscountRate);
                }

            }
            else
            {

                // Other types limit the per-unit reduction. Example: price 12 at rate 50 takes off
                // 6; with an allowed 5 the check fails, and the lowest acceptable rate becomes (1
                // - 5 / 12) × 100.
                if (m_UnLocalePrice * (1 - m_LocaleRate / 100) > newDiscount)
                {
                    blnRes = false;
                    myDiscountRate = (1 - newDiscount / m_UnLocalePrice) * 100;
                    // Rounds the suggestion up rather than to nearest: 58.3333 becomes 58.333,
                    // then 58.33, and because the third decimal 3 is between 1 and 4, 58.34. At
                    // 58.34 the reduction is 4.9992, which is within 5.
                    myDiscountRate = Tools.GetDblColumnValue(myDiscountRate.ToString("#0.000"));
                    if (myDiscountRate.ToString().Contains("."))
                    {
                        string decimalsPlace = myDiscountRate.ToString().Split(".".ToCharArray())[1];
                        if (decimalsPlace.Length >= 3)
                        {
                            int lastDecimals = Tools.GetIntColumnValue(myDiscountRate.ToString().Substring(myDiscountRate.ToString().Length - 1));
                            myDiscountRate = Tools.GetDblColumnValue(myDiscountRate.ToString("#0.00"));
                            if (lastDecimals < 5 && lastDecimals > 0)
                            {
                                myDiscountRate = myDiscountRate + 0.01;//解决当小数点两位大于4，且第三位小于5的问题
                            }
                        }
                    }
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0088, myDiscountRate);
                }

                // With the minimum amount of 0 passed by the callers, this catches rates above
                // 100, which give a negative reduction; the suggestion is then 100. An earlier
                // failure message is kept.
                if (m_UnLocalePrice * (1 - m_LocaleRate / 100) < minDiscountMoney)
                {
                    if (blnRes)
                    {
                        blnRes = false;
                        myDiscountRate = ((1 - minDiscountMoney / m_UnLocalePrice) * 100);
                        myDiscountRate = Tools.GetDblColumnValue(myDiscountRate.ToString("#0.00"));
                        strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0089, myDiscountRate);
                    }
                }
            }

            // Only an entry that passes the lower-limit checks is tested against the upper limits.
            if (blnRes)
            {
                blnRes = ValidateMaxDiscountRate(newDiscountType, newDiscountRate, newDiscount, out myDiscountRate,
                    out strDesc, maxDiscountRate, maxDiscountMoney);
            }
            // strInfo always carries the rate just checked; it is passed on as the description
            // shown in the authorisation dialog.
            strInfo = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0090, this.m_LocaleRate);

            return blnRes;
        }
        /// <summary>
        /// Checks the opposite side of the permission. For rate-type permissions the entered rate
        /// may not exceed the larger of the operator's rate and maxDiscountRate; other types cap
        /// the per-unit reduction as in ValidateDiscountRate.
        /// </summary>
        private bool ValidateMaxDiscountRate(int newDiscountType, double newDiscountRate, double newDiscount,
            out double myDiscountRate, out string strMsg, double maxDiscountRate, double maxDiscountMoney)
        {

            bool blnRes = true;
            strMsg = "";

            m_LocaleRate = System.Convert.ToDouble(this.txtDiscountRate.ControlValue);
            this.txtDiscountRate.ControlValue = this.m_LocaleRate.ToString("#0.00");
            myDiscountRate = 0;
            // Here the permission rate is raised to at least maxDiscountRate and the amount capped
            // at maxDiscountMoney; negative limits first become 100 and 0.
            GetMaxRealDiscount(ref newDiscountRate, ref newDiscount, maxDiscountRate, maxDiscountMoney);

            if (newDiscountType == 1)
            {

                // Example: an operator rate of 80 with a high limit of 100 becomes 100, so an
                // entered 105 fails and 100 passes.
                if (this.m_LocaleRate > newDiscountRate)
                {
                    blnRes = false;
                    myDiscountRate = newDiscountRate;
                    strMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0089, myDiscountRate);
                }

            }
            else
            {

                // Uses the same per-unit reduction test and round-up suggestion as
                // ValidateDiscountRate, but with the amount capped by GetMaxRealDiscount.
                if (m_UnLocalePrice * (1 - m_LocaleRate / 100) > newDiscount)
                {
                    blnRes = false;
                    myDiscountRate = (1 - newDiscount / m_UnLocalePrice) * 100;
                    myDiscountRate = Tools.GetDblColumnValue(myDiscountRate.ToString("#0.000"));
                    if (myDiscountRate.ToString().Contains("."))
                    {
                        string decimalsPlace = myDiscountRate.ToString().Split(".".ToCharArray())[1];
                        if (decimalsPlace.Length >= 3)
                        {
                            int lastDecimals = Tools.GetIntColumnValue(myDiscountRate.ToString().Substring(myDiscountRate.ToString().Length - 1));
                            myDiscountRate = Tools.GetDblColumnValue(myDiscountRate.ToString("#0.00"));
                            if (lastDecimals < 5 && lastDecimals > 0)
                            {
                                myDiscountRate = myDiscountRate + 0.01;//解决当小数点两位大于4，且第三位小于5的问题
                            }
                        }
                    }
                    blnRes = false;
                    strMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0089, myDiscountRate.ToString("#0.00"));
                }

            }

            return blnRes;
        }
        /// <summary>
        /// Applies an accepted rate. Example: unit price 20, quantity 3, rate 85 gives price 17,
        /// amount 51 and reduction 60 - 51 = 9; the results also become the new defaults.
        /// </summary>
        private void CountAfterDiscountRate()
        {
            this.m_LocaleRate = System.Convert.ToDouble(this.txtDiscountRate.ControlValue);
            this.txtDiscountRate.ControlValue = this.m_LocaleRate.ToString("#0.00");
            this.m_Price = this.m_UnLocalePrice * this.m_LocaleRate / 100;
            this.m_Money = this.m_Price * this.m_Quantity;
            this.m_LocaleMoney = this.m_UnLocaleMoney - this.m_Money;
            this.txtDiscount.ControlValue = this.m_Price.ToString(SysPara.FormatPrice());
            this.txtMoney.ControlValue = this.m_Money.ToString(SysPara.FormatMoney());
            this.m_defaultRate = this.m_LocaleRate;
            this.m_defaultPrice = this.m_Price;
            this.m_defaultMoney = this.m_Money;
        }
        /// <summary>
        /// Rate-mode path of OK: checks the current operator's limits first and asks for another
        /// operator only if that fails; on success the figures are recomputed.
        /// </summary>
        private bool CountDiscountRate()
        {

            double myDiscountRate;
            string strDesc = "";
            string strInfo = "";
            // The item-level limits come from the system high-limit rate and maximum discount; the
            // minimum reduction is fixed at 0.
            double itemMaxDiscountRate = Tools.GetDblSysPara("fintDiscountRatioHighLimit");
            double itemMaxDiscountMoney = Tools.GetDblSysPara("MaxDiscount");
            double itemMinDiscountMoney = 0;

            //验证折零售上下限
            bool blnDiscount = ValidateDiscountRate(this.curDiscountType, this.curDiscountRate, this.curDiscount,
                out myDiscountRate, out strDesc, out strInfo, itemMaxDiscountRate, itemMaxDiscountMoney, itemMinDiscountMoney);

            // rateType 0 tells ShowOtherOperator to re-check with ValidateDiscountRate under the
            // authoriser's permission.
            if (!blnDiscount)
            {
                //验证折操作员上下限
                blnDiscount = this.ShowOtherOperator(this.curDiscountType, 0, strDesc, strInfo, this.curOperator);
            }

            if (blnDiscount)
            {//合法重新计算	

                this.CountAfterDiscountRate();
            }
            else
            {//不合法保留旧数据
                // After a refusal the rate box is reset to the last accepted rate and focused for
                // another try.
                this.txtDiscountRate.Select();
                this.txtDiscountRate.ControlValue = this.m_defaultRate.ToString("#0.00");
                this.txtDiscountRate.Focus();
            }

            return blnDiscount;
        }

        /// <summary>
        /// Whole-receipt path of OK. It relies on txtDiscount_Leave having already put the computed
        /// rate into the rate box, then checks the typed total against the limits summed over all
        /// rows.
        /// </summary>
        private bool CountWholeDiscount()
        {

            string strDesc = "";
            string strInfo = "";
            // The typed total is captured first so it can be rewritten in money format if the
            // check fails.
            double strold = Tools.GetDblColumnValue(this.txtDiscount.TextBox.Text.Trim());
            double itemMaxDiscountRate = Tools.GetDblSysPara("fintDiscountRatioHighLimit");
            double itemMaxDiscountMoney = Tools.GetDblSysPara("MaxDiscount");
            double itemMinDiscountMoney = 0;
            // This is the rate txtDiscount_Leave derived from the typed total; a value of exactly
            // 100 passes ValidateWholeDiscount without any limit check.
            this.discountrate = Tools.GetDblColumnValue(this.txtDiscountRate.TextBox.Text.Trim());
            this.m_LocaleRate = this.discountrate;

            //验证折零售上下限
            bool blnDiscount = ValidateWholeDiscount(this.curDiscountType, this.curDiscountRate, this.curDiscount, out strDesc,
                itemMaxDiscountRate, itemMinDiscountMoney);

            if (!blnDiscount)
            {
                //验证折操作员上下限
                strInfo = "3";
                blnDiscount = this.ShowOtherOperator(this.curDiscountType, 3, strDesc, strInfo, this.curOperator);
            }

            if (!blnDiscount)
            {//不合法保留旧数据
                this.txtDiscount.Select();
                this.txtDiscount.ControlValue = strold.ToString(SysPara.FormatMoney());
                this.txtDiscount.Focus();
            }

            return blnDiscount;
        }
        /// <summary>
        /// Sums, over the receipt's rows, how much the given permission could take off (returned)
        /// and the smallest reduction it requires (out parameter). Both results are rounded to the
        /// money format.
        /// </summary>
        private double WholeDiscountMoney(int operDiscountType, double operDiscountMoney, double operMinDiscountRate,
            double operMaxDiscountRate, double operMinDiscountMoney, out double discountMaxTotalMoney)
        {
            // When this flag is false, rows marked special contribute nothing to either sum.
            bool IsSysSpecicalCanBeDiscount = objMdlDisInfo.IsSysSpecicalCanBeDiscount; //系统是否允许特殊商品折扣
            UFIDA.Retail.Discount.ModelItem objItem = new UFIDA.Retail.Discount.ModelItem();

            //3.0AD版本新加的：如果该明细行商品参与某个促销活动，而该活动在此单据明细行折扣时，要求进行“折扣状态”方面的保护，
            //那么，该明细行不允许折扣。
            bool IsSales = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));

            UFIDA.Retail.Discount.ItemData itemData = objMdlItem.ItemData;

            double factPice = 0;
            double discountTotalMoney = 0;
            double discountMaxTotalMoney_temp = 0;
            // Rows are visited in ItemData order; each qualifying row adds to both running sums.
            for (int i = 0; i < itemData.Count; i++)
            {

                objItem = itemData[i];
                // Rows with zero or negative quantity, such as returns, are left out of both sums.
                if (objItem.Quantity <= 0)
                {
                    continue;
                }
                //明细项折扣之前现场折扣折扣
                double opDiscountItemPrice = objItem.SceneDiscountMoney;

                double inputPrice = 0;
                double factSellMoney = objItem.FactSellMoney;
                double ItemQuantity = objItem.Quantity;
                // Earlier scene discount on the row is added back, so the limits are measured from
                // the amount before any scene discount.
                factSellMoney = factSellMoney + opDiscountItemPrice;

                //行赊销价不会出现负数
                if (factSellMoney != 0)
                {
                    // Rows with zero amount, or for which ItemData.Mod returns 0, are skipped.
                    inputPrice = UFIDA.Retail.Discount.ItemData.Mod(factSellMoney, ItemQuantity);

                    if (inputPrice != 0)
                    {
                        if (IsSysSpecicalCanBeDiscount || !objItem.IsSpecial)
                        {
                            // For rate permissions each row adds its amount minus inputPrice ×
                            // rate / 100 × quantity, using the minimum rate for the first sum and
                            // the maximum rate for the second.
                            if (operDiscountType == 1)
                            {
                                factPice = factSellMoney - (inputPrice * operMinDiscountRate / 100 * ItemQuantity);
                                discountTotalMoney += factPice;


                                factPice = factSellMoney - (inputPrice * operMaxDiscountRate / 100 * ItemQuantity);
                                discountMaxTotalMoney_temp += factPice;
                            }
                            else
                            {
                                // For amount permissions the sums are simply per-unit allowance ×
                                // quantity. Example: an allowance of 2 on rows of quantity 3 and 2
                                // gives 10.
                                factPice = operDiscountMoney * ItemQuantity;
                                discountTotalMoney += factPice;

                                factPice = operMinDiscountMoney * ItemQuantity;
                                discountMaxTotalMoney_temp += factPice;
                            }
                        }
                    }

                }

            }

            // Rounding both sums to the money format keeps the bounds compared later on the same
            // precision as the displayed totals.
            discountMaxTotalMoney = Tools.GetDblColumnValue(discountMaxTotalMoney_temp.ToString(SysPara.FormatMoney()));

            return Tools.GetDblColumnValue(discountTotalMoney.ToString(SysPara.FormatMoney()));
        }


        /// <summary>
        /// Checks a typed receipt total against bounds built from WholeDiscountMoney. The total
        /// must be at least the original total minus the allowed reduction and no more than the
        /// original total minus the required minimum.
        /// </summary>
        private bool ValidateWholeDiscount(int operDiscountType, double operMinDiscountRate, double operDiscountMoney,
            out string strDesc, double operMaxDiscountRate, double minDiscountMoney)
        {

            strDesc = "";
            // Type 0 has no permission and fails before any bound is computed.
            if (operDiscountType == 0)
            {
                return false;
            }
            else if (this.discountrate == 100)
            {
                // A rate of 100 means the total was not changed, so no limits apply.
                return true;
            }

            bool blnRes = true;
            double WholeDiscountReduce = 0;
            double discountTotalMoney = 0;
            double Price = 0;
            double factSellPrice = 0;

            // The branch below is chosen by the logged-in operator's type even when an authorising
            // operator's permission is being checked; the two branches differ only in rounding the
            // upper bound to five decimals.
            double discountMaxTotalMoney = 0;
            //用了现场折扣
            if (this.curDiscountType == 1)
            {
                //操作方式：整单实销金额（原金额为负的情况下要走系统配置）

                discountTotalMoney = this.WholeDiscountMoney(operDiscountType, operDiscountMoney, operMinDiscountRate, operMaxDiscountRate, minDiscountMoney,
                    out discountMaxTotalMoney);

                WholeDiscountReduce = 0;
                // Price is the typed receipt total; factSellPrice is the original total shown in
                // txtPrice.
                Price = Tools.GetDblColumnValue(this.txtDiscount.TextBox.Text.Trim());
                factSellPrice = Tools.GetDblColumnValue(this.txtPrice.TextBox.Text.Trim());
                // Lower bound example: original total 100 with an allowed reduction of 10 gives
                // 90, so a typed 85 fails with 90 named in the message.
                WholeDiscountReduce = factSellPrice - discountTotalMoney;
                WholeDiscountReduce = Tools.GetDblColumnValue(WholeDiscountReduce.ToString("#0.00000"));
                if (Price < WholeDiscountReduce)
                {
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0091, WholeDiscountReduce.ToString(SysPara.FormatMoney()));
                    blnRes = false;
                }

                // Upper bound: with a required minimum of 0 it is the original total itself, so a
                // typed 105 fails. When both bounds fail, the upper-bound message is the one kept.
                WholeDiscountReduce = factSellPrice - discountMaxTotalMoney;
                if (Price > WholeDiscountReduce)
                {
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0092, WholeDiscountReduce.ToString(SysPara.FormatMoney()));
                    blnRes = false;
                }
            }
            else
            {
                //操作方式：整单实销金额（原金额为负的情况下要走系统配置）
                discountTotalMoney = this.WholeDiscountMoney(operDiscountType, operDiscountMoney, operMinDiscountRate,
                                            operMaxDiscountRate, minDiscountMoney, out discountMaxTotalMoney);


                WholeDiscountReduce = 0;
                Price = Tools.GetDblColumnValue(this.txtDiscount.TextBox.Text.Trim());
                factSellPrice = Tools.GetDblColumnValue(this.txtPrice.TextBox.Text.Trim());
                // The lower bound is rounded to five decimals before comparing, so tiny
                // floating-point residue cannot fail an exact entry.
                WholeDiscountReduce = factSellPrice - discountTotalMoney;
                WholeDiscountReduce = Tools.GetDblColumnValue(WholeDiscountReduce.ToString("#0.00000"));
                if (Price < WholeDiscountReduce)
                {
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0091, WholeDiscountReduce.ToString(SysPara.FormatMoney()));
                    blnRes = false;
                }

                WholeDiscountReduce = factSellPrice - discountMaxTotalMoney;

                // In this branch the upper bound gets the same five-decimal rounding.
                WholeDiscountReduce = Tools.GetDblColumnValue(WholeDiscountReduce.ToString("#0.00000"));
                if (Price > WholeDiscountReduce)
                {
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0092, WholeDiscountReduce.ToString(SysPara.FormatMoney()));
                    blnRes = false;
                }
            }

            return blnRes;
        }

        /// <summary>
        /// Asks whether another operator should authorise the refused discount, then re-validates
        /// under that operator's limits. If the new operator also fails, the method calls itself
        /// with the new name and message, and this repeats until a check passes or the user
        /// declines or cancels.
        /// </summary>
        private bool ShowOtherOperator(int operDiscountType, int rateType, string strDesc, string showInfo, string strOperator)
        {
            bool blnRes = false;
            string strInfo = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0093, strOperator, strDesc);
            // For an operator without any discount permission, the prompt uses a separate message
            // that names only the operator.
            if (operDiscountType == 0)
            {
                strInfo = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0094, strOperator);
            }
            // Answering anything but Yes ends the chain with false.
            if (DialogResult.Yes == RetailMessageBox.ShowQuestion(strInfo))
            {
                frmInputOperator frmOperator = new frmInputOperator();
                // The description shows the refused figure, and CheckAll passes on the "all rows"
                // checkbox state.
                frmOperator.Desc = showInfo;
                frmOperator.CheckAll = this.chkSelectAll.Checked;
                if (DialogResult.OK == frmOperator.ShowDialog(this))
                {
                    double DiscountRate;
                    double DiscountPrice;
                    double DiscountMoney;
                    //被授权的操作员的折扣权限大小
                    double maxDiscountRate = frmOperator.MaxDiscountRate;
                    // These limits come from the authorising operator, not the logged-in one, and
                    // feed the ValidateMax* step; the minimum reduction stays 0.
                    double maxDiscountMoney = frmOperator.MaxDiscount;
                    double minDiscountMoney = 0;

                    // The authoriser's own permission must first lie within the system limits; if
                    // it does not, a message is shown and the chain stops with false.
                    bool flag = IsOpStoSceneDiscount(frmOperator.DiscountType, frmOperator.MinDiscountRate, maxDiscountRate, maxDiscountMoney);
                    if (!flag)
                    {
                        UFIDA.Retail.Discount.ItemData.MessageBox("现场折", "XCZ0016");
                        blnRes = false;
                        return blnRes;
                    }

                    // rateType picks the validator matching the caller: 0 rate, 1 price, 2 line
                    // amount, 3 whole receipt.
                    switch (rateType)
                    {
                        case 0:
                            blnRes = this.ValidateDiscountRate(frmOperator.DiscountType, frmOperator.MinDiscountRate, frmOperator.MaxDiscount,
                                out DiscountRate, out strDesc, out showInfo, maxDiscountRate, maxDiscountMoney, minDiscountMoney);
                            break;
                        case 1:
                            blnRes = this.ValidateDiscountPrice(frmOperator.DiscountType, frmOperator.MinDiscountRate, frmOperator.MaxDiscount,
                                out DiscountPrice, out strDesc, out showInfo, maxDiscountRate, maxDiscountMoney, minDiscountMoney);
                            break;
                        case 2:
                            blnRes = this.ValidateDiscountMoney(frmOperator.DiscountType, frmOperator.MinDiscountRate, frmOperator.MaxDiscount,
                                out DiscountMoney, out strDesc, out showInfo, maxDiscountRate, maxDiscountMoney, minDiscountMoney);
                            break;
                        case 3:
                            blnRes = this.ValidateWholeDiscount(frmOperator.DiscountType, frmOperator.MinDiscountRate, frmOperator.MaxDiscount,
                               out strDesc, maxDiscountRate, minDiscountMoney);
                            break;

                    }

                    // A failed check recurses with the authoriser's permission type and name, so
                    // the next prompt names the operator who just failed.
                    if (!blnRes)
                    {
                        return this.ShowOtherOperator(frmOperator.DiscountType, rateType, strDesc, showInfo, frmOperator.OtherOperator);
                    }


                    // Recorded only after a successful check, so the result XML names the operator
                    // whose limits allowed the discount.
                    this.OtherOperator = frmOperator.OtherOperator;
                }

            }
            return blnRes;
        }

        //回复折扣内存数据
        private void SetSourceData()
        {
            // Restores the item rows from the snapshot taken in Load, matching rows and columns by
            // index, so the snapshot must have at least as many rows and columns as ItemData. The
            // form owning the bound control then redisplays its totals.
            UFIDA.Retail.Discount.ItemData ItemInfo = objMdlItem.ItemData;

            for (int Row = 0; Row < ItemInfo.Count; Row++)
            {
                for (int pos = 0; pos < ItemInfo.Columns.Count; pos++)
                {
                    ItemInfo.Rows[Row][pos] = objSTable.Rows[Row][pos];
                }
            }

            // The owning form is found through the item data's bound control and must be a
            // FormRetail for the total refresh.
            FormRetail Promotionfrm = ItemInfo.RefControl.FindForm() as FormRetail;
            Promotionfrm.DiplayTotal();
        }

        /// <summary>
        /// Checks that an authorising operator's own permission lies within the system limits. A
        /// rate-type permission needs the UseDiscount flag on and its range inside the system's
        /// minimum and maximum rates.
        /// </summary>
        private bool IsOpStoSceneDiscount(int opDiscountType, double opMinDiscountRate, double opMaxDiscountRate, double opMaxDiscountMoney)
        {
            bool useDiscountRate = Tools.GetBoolSysPara("UseDiscount");
            double miniDiscountRateSys = SysPara.GetDouble("MinDiscountRate");
            double maxDiscountRateSys = SysPara.GetDouble("MaxDiscountRate");
            double maxDiscountMoneySys = Tools.GetDblSysPara("MaxDiscount");
            bool flag = false;
            switch (opDiscountType)
            {
                case 1:
                    if (useDiscountRate == true &&
                        opMinDiscountRate >= miniDiscountRateSys &&
                        opMaxDiscountRate <= maxDiscountRateSys)
                    {
                        flag = true;
                    }
                    break;
                // An amount-type permission needs UseDiscount off and a maximum discount no larger
                // than the system's.
                case 2:
                    if (useDiscountRate == false &&
                        opMaxDiscountMoney <= maxDiscountMoneySys)
                    {
                        flag = true;
                    }
                    break;
            }

            // Any other permission type, including 0, is refused.
            return flag;
        }
        /// <summary>
        /// 校验输入的实销价是否在折扣权限范围内，超出时给出允许的实销价
        /// </summary>
        private bool ValidateDiscountPrice(int newDiscountType, double newDiscountRate, double newDiscount, out double myDiscountMoney,
            out string strDesc, out string strInfo, double maxDiscountRate, double maxDiscountMoney, double minDiscountMoney)
        {

            // Price-mode counterpart of ValidateDiscountRate; it reads the entered unit price and,
            // on failure, returns the nearest acceptable price in myDiscountMoney.
            if (newDiscountType == 0)
            {
                strDesc = "";
                myDiscountMoney = 0;
                strInfo = "";
                return false;
            }

            myDiscountMoney = 0;
            bool blnRes = true;
            strDesc = "";
            strInfo = "";

            // Reparses the entered price and writes it back formatted, so the message and the
            // figure shown agree.
            m_Price = System.Convert.ToDouble(this.txtDiscount.ControlValue);
            this.txtDiscount.ControlValue = this.m_Price.ToString(SysPara.FormatPrice());

            GetRealDiscount(ref newDiscountRate, ref newDiscount);

            if (newDiscountType == 1)
            {

                // Example: base price 50, minimum rate 80, entered price 35 gives 70 percent,
                // which is below 80, so the suggested price is 50 × 80 / 100 = 40.
                if (m_Price / m_UnLocalePrice * 100 < newDiscountRate)
                {
                    blnRes = false;
                    myDiscountMoney = (m_UnLocalePrice * newDiscountRate / 100);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0095, myDiscountMoney.ToString(SysPara.FormatPrice()));
                }
            }
            else
            {

                // For amount permissions the per-unit reduction may not exceed the allowance; base
                // price 50 with allowance 8 suggests 42.
                if ((m_UnLocalePrice - m_Price) > newDiscount)
                {
                    blnRes = false;
                    myDiscountMoney = (m_UnLocalePrice - newDiscount);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0095, myDiscountMoney.ToString(SysPara.FormatPrice()));
                }

                // With the minimum reduction of 0 passed by the callers, this refuses prices above
                // the base price and suggests the base price itself.
                if ((m_UnLocalePrice - m_Price) < minDiscountMoney)
                {
                    if (blnRes)
                    {
                        blnRes = false;
                        myDiscountMoney = (m_UnLocalePrice - minDiscountMoney);
                        strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0096, myDiscountMoney.ToString(SysPara.FormatPrice()));
                    }
                }
            }

            if (blnRes)
            {
                blnRes = ValidateMaxDiscountPrice(newDiscountType, newDiscountRate, newDiscount, out myDiscountMoney,
                    out strDesc, maxDiscountRate, maxDiscountMoney);
            }
            // The description carries the entered price for the authorisation dialog.
            strInfo = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0097, this.m_Price.ToString(SysPara.FormatPrice()));

            return blnRes;
        }
        /// <summary>
        /// Upper-limit check for the price mode, using the permission widened by
        /// GetMaxRealDiscount: the price may not exceed the base price times the limit rate, and
        /// the reduction may not exceed the capped amount.
        /// </summary>
        private bool ValidateMaxDiscountPrice(int newDiscountType, double newDiscountRate, double newDiscount, out double myDiscountMoney, out string strDesc,
            double maxDiscountRate, double maxDiscountMoney)
        {
            myDiscountMoney = 0;

            bool blnRes = true;
            strDesc = "";

            m_Price = System.Convert.ToDouble(this.txtDiscount.ControlValue);
            this.txtDiscount.ControlValue = this.m_Price.ToString(SysPara.FormatPrice());

            GetMaxRealDiscount(ref newDiscountRate, ref newDiscount, maxDiscountRate, maxDiscountMoney);

            if (newDiscountType == 1)
            {

                // Example: base price 50 with a limit rate of 100 refuses 55 (110 percent) and
                // suggests 50.
                if (m_Price / m_UnLocalePrice * 100 > newDiscountRate)
                {
                    blnRes = false;
                    myDiscountMoney = (m_UnLocalePrice * newDiscountRate / 100);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0096, myDiscountMoney);
                }
            }
            else
            {

                if ((m_UnLocalePrice - m_Price) > newDiscount)
                {
                    blnRes = false;
                    myDiscountMoney = ((m_UnLocalePrice - newDiscount));
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0096, myDiscountMoney);
                }
            }
            return blnRes;
        }
        /// <summary>
        /// Applies an accepted unit price. Example: base price 20, quantity 3, price 16 gives rate
        /// 80 and amount 48; the stored reduction is (60 - 48) / 3 = 4 per unit.
        /// </summary>
        private void CountAfterDiscountPrice()
        {
            this.m_Price = System.Convert.ToDouble(this.txtDiscount.ControlValue);
            this.txtDiscount.ControlValue = this.m_Price.ToString(SysPara.FormatPrice());
            this.m_LocaleRate = this.m_Price / this.m_UnLocalePrice * 100;
            // Each ToString and parse round-trip replaces the value with its default string form
            // before the next step uses it.
            string strNew = m_LocaleRate.ToString();
            this.m_LocaleRate = System.Convert.ToDouble(strNew);
            this.m_Money = this.m_Price * this.m_Quantity;
            strNew = m_Money.ToString();
            this.m_Money = System.Convert.ToDouble(strNew);
            strNew = this.m_UnLocaleMoney.ToString();
            this.m_UnLocaleMoney = Tools.GetDblColumnValue(strNew);
            this.m_LocaleMoney = this.m_UnLocaleMoney - this.m_Money;
            // Unlike the other two modes, the reduction is divided by quantity here, so it ends up
            // per unit.
            strNew = (this.m_LocaleMoney / this.m_Quantity).ToString();
            this.m_LocaleMoney = System.Convert.ToDouble(strNew);
            this.txtMoney.ControlValue = this.m_Money.ToString(SysPara.FormatMoney());
            this.txtDiscountRate.ControlValue = this.m_LocaleRate.ToString("#0.00");
            this.m_defaultRate = this.m_LocaleRate;
            this.m_defaultPrice = this.m_Price;
            this.m_defaultMoney = this.m_Money;
        }
        /// <summary>
        /// Price-mode path of OK; same flow as CountDiscountRate, with rateType 1 for the
        /// authorisation re-check.
        /// </summary>
        private bool CountDiscountPrice()
        {

            double myDiscountMoney;
            string strDesc = "";
            string strInfo = "";
            double itemMaxDiscountRate = Tools.GetDblSysPara("fintDiscountRatioHighLimit");
            double itemMaxDiscountMoney = Tools.GetDblSysPara("MaxDiscount");
            double itemMinDiscountMoney = 0;

            //验证折零售上下限
            bool blnDiscount = ValidateDiscountPrice(this.curDiscountType, this.curDiscountRate, this.curDiscount,
                out myDiscountMoney, out strDesc, out strInfo, itemMaxDiscountRate, itemMaxDiscountMoney, itemMinDiscountMoney);

            if (!blnDiscount)
            {
                //验证折操作员上下限
                blnDiscount = this.ShowOtherOperator(this.curDiscountType, 1, strDesc, strInfo, this.curOperator);
            }

            if (blnDiscount)
            {//合法重新计算	
                this.CountAfterDiscountPrice();
            }
            else
            {//不合法保留旧数据
                // After a refusal the price box gets the last accepted price back and keeps focus.
                this.txtDiscount.Select();
                this.txtDiscount.ControlValue = this.m_defaultPrice.ToString(SysPara.FormatPrice());
                this.txtDiscount.Focus();
            }

            return blnDiscount;
        }

        /// <summary>
        /// 校验输入的实销金额是否在折扣权限范围内，超出时给出允许的实销金额
        /// </summary>
        private bool ValidateDiscountMoney(int newDiscountType, double newDiscountRate, double newDiscount, out double myDiscountMoney, out string strDesc,
            out string strInfo, double maxDiscountRate, double maxDiscountMoney, double minDiscountMoney)
        {

            // Line-amount counterpart of the other validators; it works on the whole line, and on
            // failure myDiscountMoney carries the nearest acceptable line amount.
            if (newDiscountType == 0)
            {
                strDesc = "";
                myDiscountMoney = 0;
                strInfo = "";
                return false;
            }
            bool blnRes = true;
            strDesc = "";
            strInfo = "";
            myDiscountMoney = 0;

            // Reparses and reformats the amount so the checks below use exactly what is shown.
            m_Money = System.Convert.ToDouble(this.txtMoney.ControlValue);

            this.txtMoney.ControlValue = this.m_Money.ToString(SysPara.FormatMoney());
            GetRealDiscount(ref newDiscountRate, ref newDiscount);

            double DiscountMoney = 0;

            if (newDiscountType == 1)
            {
                // For rate permissions the amount is turned into a percentage of the undiscounted
                // line. Both sides are rounded to the money format before comparing, so 51 out of
                // 60 counts as exactly 85.
                DiscountMoney = this.m_Money / (this.m_UnLocalePrice * this.m_Quantity) * 100;
                DiscountMoney = Tools.GetDblColumnValue(DiscountMoney.ToString(SysPara.FormatMoney()));
                newDiscountRate = Tools.GetDblColumnValue(newDiscountRate.ToString(SysPara.FormatMoney()));
                if (DiscountMoney < newDiscountRate)
                {
                    blnRes = false;
                    myDiscountMoney = (this.m_UnLocalePrice * newDiscountRate * this.m_Quantity / 100);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0098, myDiscountMoney.ToString(SysPara.FormatMoney()));
                }

            }
            else
            {
                // For amount permissions the per-unit reduction is checked. Example: base price
                // 20, quantity 3, amount 51 gives 20 - 17 = 3; against an allowance of 2 it fails
                // and suggests (20 - 2) × 3 = 54.
                DiscountMoney = this.m_UnLocalePrice - this.m_Money / this.m_Quantity;
                DiscountMoney = Tools.GetDblColumnValue(DiscountMoney.ToString(SysPara.FormatMoney()));
                newDiscount = Tools.GetDblColumnValue(newDiscount.ToString(SysPara.FormatMoney()));
                if (DiscountMoney > newDiscount)
                {
                    blnRes = false;
                    myDiscountMoney = ((this.m_UnLocalePrice - newDiscount) * this.m_Quantity);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0098, myDiscountMoney.ToString(SysPara.FormatMoney()));
                }

                // With the minimum of 0 passed by the callers, this refuses amounts above the
                // undiscounted line and suggests the undiscounted amount.
                DiscountMoney = this.m_UnLocalePrice - this.m_Money / this.m_Quantity;
                DiscountMoney = Tools.GetDblColumnValue(DiscountMoney.ToString(SysPara.FormatMoney()));
                minDiscountMoney = Tools.GetDblColumnValue(minDiscountMoney.ToString(SysPara.FormatMoney()));
                if (DiscountMoney < minDiscountMoney)
                {
                    if (blnRes)
                    {
                        blnRes = false;
                        myDiscountMoney = ((this.m_UnLocalePrice - minDiscountMoney) * this.m_Quantity);
                        strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0099, myDiscountMoney.ToString(SysPara.FormatMoney()));
                    }
                }
            }

            if (blnRes)
            {
                // A message left from the lower checks is cleared before the upper check can set
                // its own.
                strDesc = "";
                blnRes = ValidateMaxDiscountMoney(newDiscountType, newDiscountRate, newDiscount, out myDiscountMoney,
                out strDesc, maxDiscountRate, maxDiscountMoney);
            }
            // The description passed to the authorisation dialog carries the entered line amount.
            strInfo = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0100, this.m_Money.ToString(SysPara.FormatMoney()));

            return blnRes;
        }
        /// <summary>
        /// Upper-limit check for the line-amount mode, using the permission widened by
        /// GetMaxRealDiscount.
        /// </summary>
        private bool ValidateMaxDiscountMoney(int newDiscountType, double newDiscountRate, double newDiscount, out double myDiscountMoney,
            out string strDesc, double maxDiscountRate, double maxDiscountMoney)
        {
            bool blnRes = true;
            strDesc = "";
            myDiscountMoney = 0;

            m_Money = System.Convert.ToDouble(this.txtMoney.ControlValue);

            this.txtMoney.ControlValue = this.m_Money.ToString(SysPara.FormatMoney());
            GetMaxRealDiscount(ref newDiscountRate, ref newDiscount, maxDiscountRate, maxDiscountMoney);

            double DiscountMoney = 0;
            // The per-unit reduction is computed once and rounded to the money format, like the
            // lower check.
            DiscountMoney = this.m_UnLocalePrice - this.m_Money / this.m_Quantity;
            DiscountMoney = Tools.GetDblColumnValue(DiscountMoney.ToString(SysPara.FormatMoney()));
            if (newDiscountType == 1)
            {
                // Rate permissions compare the unrounded percentage of the undiscounted line
                // against the limit rate.
                if (this.m_Money / (this.m_UnLocalePrice * this.m_Quantity) * 100 > newDiscountRate)
                {
                    blnRes = false;
                    myDiscountMoney = (this.m_UnLocalePrice * newDiscountRate * this.m_Quantity / 100);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0099, myDiscountMoney);
                }

            }
            else
            {
                if (DiscountMoney > newDiscount)
                {
                    blnRes = false;
                    // Here the suggestion subtracts the allowance once from the undiscounted line
                    // total, not allowance × quantity as in ValidateDiscountMoney.
                    myDiscountMoney = (this.m_UnLocalePrice * this.m_Quantity - newDiscount);
                    strDesc = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0099, myDiscountMoney);
                }
            }

            return blnRes;
        }
        /// <summary>
        /// Applies an accepted line amount. Example: base price 20, quantity 3, amount 48 gives
        /// price 16, rate 80 and reduction 12.
        /// </summary>
        private void CountAfterDiscountMoney()
        {
            m_Money = System.Convert.ToDouble(this.txtMoney.ControlValue);
            this.txtMoney.ControlValue = this.m_Money.ToString(SysPara.FormatMoney());
            // The unit price is rounded to the price format before the rate is derived from it.
            this.m_Price = this.m_Money / this.m_Quantity;
            string strNew = m_Price.ToString(SysPara.FormatPrice());
            this.m_Price = System.Convert.ToDouble(strNew);
            this.m_LocaleRate = this.m_Price / this.m_UnLocalePrice * 100;
            // The rate is stored as the reported rate before its own rounding, so btnOK_Click
            // reports this value whenever it is not 100.
            wholeDisountRate = this.m_LocaleRate;

            // The rate is rounded using the price format, then shown with two decimals.
            strNew = m_LocaleRate.ToString(SysPara.FormatPrice());
            this.m_LocaleRate = System.Convert.ToDouble(strNew);
            this.m_LocaleMoney = this.m_UnLocaleMoney - this.m_Money;
            strNew = m_LocaleMoney.ToString();
            this.m_LocaleMoney = System.Convert.ToDouble(strNew);
            // The price is written with plain ToString() rather than the price format.
            this.txtDiscount.ControlValue = this.m_Price.ToString();
            this.txtDiscountRate.ControlValue = this.m_LocaleRate.ToString("#0.00");
            this.m_defaultRate = this.m_LocaleRate;
            this.m_defaultPrice = this.m_Price;
            this.m_defaultMoney = this.m_Money;
        }
        /// <summary>
        /// Line-amount path of OK; same flow as CountDiscountRate, with rateType 2 for the
        /// authorisation re-check.
        /// </summary>
        private bool CountDiscountMoney()
        {
            double myDiscountMoney;
            string strDesc = "";
            string strInfo = "";
            double itemMaxDiscountRate = Tools.GetDblSysPara("fintDiscountRatioHighLimit");
            double itemMaxDiscountMoney = Tools.GetDblSysPara("MaxDiscount");
            double itemMinDiscountMoney = 0;

            //验证折零售上下限
            bool blnDiscount = ValidateDiscountMoney(this.curDiscountType, this.curDiscountRate, this.curDiscount,
                out myDiscountMoney, out strDesc, out strInfo, itemMaxDiscountRate, itemMaxDiscountMoney, itemMinDiscountMoney);

            if (!blnDiscount)
            {
                //验证折操作员上下限
                blnDiscount = this.ShowOtherOperator(this.curDiscountType, 2, strDesc, strInfo, this.curOperator);
            }

            if (blnDiscount)
            {//合法重新计算	

                this.CountAfterDiscountMoney();
            }
            else
            {//不合法保留旧数据
                // After a refusal the amount box gets the last accepted amount back and keeps
                // focus.
                this.txtMoney.Select();
                this.txtMoney.ControlValue = this.m_defaultMoney.ToString(SysPara.FormatMoney());
                this.txtMoney.Focus();
            }

            return blnDiscount;
        }

        /// <summary>
        /// Tightens a permission to the system limits when staff management is on: the minimum rate
        /// is raised to the system minimum (70 becomes 80 under a system 80) and the amount is
        /// capped at the system maximum. With it off, both values pass through unchanged.
        /// </summary>
        private void GetRealDiscount(ref double realDiscountRate, ref double realDiscount)
        {

            bool manageStaff = Tools.GetBoolSysPara("ManageStaff");

            if (manageStaff)
            {
                double minDiscountRate = Tools.GetDblSysPara("MinDiscountRate");
                double maxDiscount = Tools.GetDblSysPara("MaxDiscount");

                // A negative system minimum rate becomes 100, which allows no rate discount; a
                // negative maximum becomes 0, which allows no reduction.
                if (minDiscountRate < 0)
                {
                    minDiscountRate = 100;
                }
                if (maxDiscount < 0)
                {
                    maxDiscount = 0;
                }

                if (realDiscountRate < minDiscountRate)
                    realDiscountRate = minDiscountRate;

                if (realDiscount > maxDiscount)
                    realDiscount = maxDiscount;
            }

        }
        /// <summary>
        /// Merges a permission with given upper limits. The rate becomes the larger of the two, so
        /// ValidateMax* accepts rates up to it, and the amount becomes the smaller of the two.
        /// </summary>
        private void GetMaxRealDiscount(ref double realDiscountRate, ref double realDiscount, double maxDiscountRate, double maxDiscountMoney)
        {
            int curDiscountType = Tools.GetIntSysPara("fintDiscountType");

            if (maxDiscountRate < 0)
            {
                maxDiscountRate = 100;
            }
            if (maxDiscountMoney < 0)
            {
                maxDiscountMoney = 0;
            }

            // Example: an operator rate of 90 against a limit of 95 becomes 95; a negative limit
            // counts as 100.
            if (realDiscountRate < maxDiscountRate)
                realDiscountRate = maxDiscountRate;

            if (realDiscount > maxDiscountMoney)
                realDiscount = maxDiscountMoney;

        }

        /// <summary>
        /// 校验输入的折扣率，合法时重新计算实销价和实销金额
        /// </summary>
        private void txtDiscountRate_Leave(object sender, System.EventArgs e)
        {

            // The Leave handlers do no validation when focus moves to Cancel, so cancelling never
            // triggers a warning.
            if (this.btnCancel1.Focused)
                return;


            // In whole-receipt mode the rate box is driven by txtDiscount_Leave and is not
            // recomputed here.
            if (this.rdWholeDiscount.Checked == true)
                return;

            // Non-numeric text is replaced by the last accepted rate without a warning.
            if (!Tools.IsNumeric(this.txtDiscountRate.ControlValue))
            {//不合理输入
                this.txtDiscountRate.Select();
                this.txtDiscountRate.ControlValue = this.m_defaultRate.ToString("#0.00");
                this.txtDiscountRate.Focus();
                return;
            }

            m_LocaleRate = Tools.GetDblColumnValue(this.txtDiscountRate.ControlValue);
            if (m_LocaleRate < 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0101);
                this.txtDiscountRate.Select();
                this.txtDiscountRate.ControlValue = this.m_defaultRate.ToString("#0.00");
                this.txtDiscountRate.Focus();
                return;
            }
            else if (m_LocaleRate > 1000000000)
            {
                // Rates above one billion are refused just like negative ones.
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0102);
                this.txtDiscountRate.Select();
                this.txtDiscountRate.ControlValue = this.m_defaultRate.ToString("#0.00");
                this.txtDiscountRate.Focus();
                return;
            }

            // Only range checks happen on leaving the box; permission limits are enforced when OK
            // is pressed.
            this.CountAfterDiscountRate();
        }

        /// <summary>
        /// 校验输入的实销价，合法时重新计算；整单实销金额方式下计算整单折扣率
        /// </summary>
        private void txtDiscount_Leave(object sender, EventArgs e)
        {
            // In whole-receipt mode the typed total is turned into a rate against the original
            // total, with the ItemData.Mod result scaled by 100; a zero original total leaves the
            // rate at 0.
            if (rdWholeDiscount.Checked == true)
            {
                double priceTotal = Tools.GetDblColumnValue(this.txtDiscount.TextBox.Text.ToString());
                double DiscountTotal = 0;
                if (FactSellMoneyTotal != 0)
                    DiscountTotal = UFIDA.Retail.Discount.ItemData.Mod(priceTotal, FactSellMoneyTotal) * 100;

                // Stored as the reported rate, so a typed total that gives exactly 100 leaves the
                // line rate in the result.
                this.wholeDisountRate = DiscountTotal;

                this.txtDiscountRate.TextBox.Text = DiscountTotal.ToString(SysPara.FormatMoney());
                return;
            }

            // The Cancel check comes after the whole-receipt branch, so the rate is still computed
            // when leaving towards Cancel.
            if (this.btnCancel1.Focused)
                return;


            if (!Tools.IsNumeric(this.txtDiscount.ControlValue))
            {
                this.txtDiscount.Select();
                this.txtDiscount.ControlValue = this.m_defaultPrice.ToString(SysPara.FormatPrice());
                this.txtDiscount.Focus();
                return;
            }

            // The range checks compare the price after rounding to the price format.
            m_Price = Tools.GetDblColumnValue(this.txtDiscount.ControlValue);
            if (Tools.GetDblColumnValue(m_Price.ToString(SysPara.FormatPrice())) < 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0103);
                this.txtDiscount.Select();
                this.txtDiscount.ControlValue = this.m_defaultPrice.ToString(SysPara.FormatPrice());
                this.txtDiscount.Focus();
                return;
            }
            else if (Tools.GetDblColumnValue(m_Price.ToString(SysPara.FormatPrice())) > 1000000000)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0104);
                this.txtDiscount.Select();
                this.txtDiscount.ControlValue = this.m_defaultPrice.ToString(SysPara.FormatPrice());
                this.txtDiscount.Focus();
                return;
            }


            // A valid price is applied at once and focus moves to OK, so Enter then confirms.
            this.CountAfterDiscountPrice();
            this.btnOK1.Select();
        }

        /// <summary>
        /// 校验输入的实销金额，合法时重新计算
        /// </summary>
        private void txtMoney_Leave(object sender, EventArgs e)
        {

            // Same guards as the rate box: skipped when heading to Cancel or in whole-receipt
            // mode.
            if (this.btnCancel1.Focused)
                return;


            if (this.rdWholeDiscount.Checked == true)
                return;

            if (!Tools.IsNumeric(this.txtMoney.ControlValue))
            {
                this.txtMoney.Select();
                this.txtMoney.ControlValue = this.m_defaultMoney.ToString(SysPara.FormatMoney());
                this.txtMoney.Focus();
                return;
            }

            // The range checks compare the amount after rounding to the money format.
            m_Money = Tools.GetDblColumnValue(this.txtMoney.ControlValue);

            if (Tools.GetDblColumnValue(m_Money.ToString(SysPara.FormatMoney())) < 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0105);
                this.txtMoney.Select();
                this.txtMoney.ControlValue = this.m_defaultMoney.ToString(SysPara.FormatPrice());
                this.txtMoney.Focus();
                return;
            }
            else if (Tools.GetDblColumnValue(m_Money.ToString(SysPara.FormatMoney())) > 1000000000)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0106);
                this.txtMoney.Select();
                this.txtMoney.ControlValue = this.m_defaultMoney.ToString(SysPara.FormatMoney());
                this.txtMoney.Focus();
                return;
            }


            // A valid amount is applied at once, updating price and rate, and focus moves to OK.
            this.CountAfterDiscountMoney();
            this.btnOK1.Select();
        }

        /// <summary>
        /// Shared by all four radios; switches the boxes, captions, formats and styled buttons to
        /// the newly chosen mode.
        /// </summary>
        private void rdDiscountType_CheckedChanged(object sender, System.EventArgs e)
        {

            RadioButton rdo = (RadioButton)sender;

            // The handler also fires for the radio being unchecked; only the newly checked one
            // acts.
            if (rdo.Checked)
            {
                int curSelectedDiscountType = GetDiscountType();
                this.txtMoney.Visible = true;
                this.chkSelectAll.Visible = true;

                // The "all rows" option is available only to operators with rate-type permission;
                // for anyone else it is unchecked and disabled.
                if (this.curDiscountType == 1)
                {
                    this.chkSelectAll.EnableControl = "True";
                    this.btnSelectAll.Enabled = true;

                }
                else
                {
                    this.chkSelectAll.Checked = false;
                    this.chkSelectAll.EnableControl = "False";
                    this.btnSelectAll.Enabled = false;
                }

                // Captions and formats are reset on every switch because the whole-receipt mode
                // changes them.
                this.txtDiscount.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtDiscount_Caption;
                this.txtPrice.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtPrice_Caption;

                #region 金额、实销价的精度
                this.txtDiscount.Format = SysPara.FormatPrice();
                this.txtMoney.Format = SysPara.FormatMoney();
                this.txtPrice.Format = SysPara.FormatPrice();
                #endregion
                // Leaving the whole-receipt mode puts the single-line undiscounted figures back
                // into the boxes.
                if (this.m_InputDiscountType == 4)//整单实销金额还原
                {
                    this.txtMoney.ControlValue = this.m_UnLocaleMoney.ToString(SysPara.FormatMoney());
                    this.txtDiscountRate.ControlValue = "100";
                    this.txtDiscount.ControlValue = this.m_UnLocalePrice.ToString(SysPara.FormatPrice());
                    this.txtPrice.ControlValue = this.m_UnLocalePrice.ToString(SysPara.FormatPrice());


                }
                // Sets m_InputDiscountType in the second numbering: radio 0 gives 2, radio 1 gives
                // 1, radio 2 gives 3 and radio 3 gives 4.
                switch (curSelectedDiscountType)
                {
                    case 0://折扣率
                        this.m_InputDiscountType = 2;
                        this.txtDiscount.EnableControl = "false";
                        this.txtPrice.EnableControl = "false";
                        this.txtDiscountRate.EnableControl = "true";
                        this.txtMoney.EnableControl = "false";
                        // The styled buttons are the visible mode selectors, so their Checked
                        // state is kept in step with the hidden radios.
                        this.btnDiscountRate.Checked = true;
                        this.btnDiscountPrice.Checked = false;
                        this.btnDiscountMoney.Checked = false;
                        this.btnWholeDiscount.Checked = false;

                        this.txtDiscountRate.Select();
                        this.txtDiscountRate.Focus();
                        break;
                    case 1://实销价
                        this.m_InputDiscountType = 1;
                        this.txtDiscount.EnableControl = "true";
                        this.txtPrice.EnableControl = "false";
                        this.txtDiscountRate.EnableControl = "false";
                        this.txtMoney.EnableControl = "false";
                        this.chkSelectAll.EnableControl = "false";
                        // Price and line-amount modes clear and disable the "all rows" option,
                        // even for operators with rate-type permission.
                        this.chkSelectAll.ControlValue = "0";
                        this.btnSelectAll.Enabled = false;
                        this.txtDiscount.Select();
                        this.txtDiscount.Focus();
                        this.btnDiscountRate.Checked = false;
                        this.btnDiscountPrice.Checked = true;
                        this.btnDiscountMoney.Checked = false;
                        this.btnWholeDiscount.Checked = false;
                        break;
                    case 2://实销金额
                        this.m_InputDiscountType = 3;
                        this.txtDiscount.EnableControl = "false";
                        this.txtPrice.EnableControl = "false";
                        this.txtDiscountRate.EnableControl = "false";
                        this.txtMoney.EnableControl = "true";
                        this.chkSelectAll.EnableControl = "false";
                        this.chkSelectAll.ControlValue = "0";
                        this.btnSelectAll.Enabled = false;
                        this.txtMoney.Select();
                        this.txtMoney.Focus();
                        this.btnDiscountRate.Checked = false;
                        this.btnDiscountPrice.Checked = false;
                        this.btnDiscountMoney.Checked = true;
                        this.btnWholeDiscount.Checked = false;
                        break;
                    case 3://整单实销金额
                        // Whole-receipt mode hides the line-amount box and the "all rows" option,
                        // and relabels the price boxes for receipt totals.
                        this.m_InputDiscountType = 4;
                        this.txtMoney.Visible = false;
                        this.chkSelectAll.Checked = false;
                        this.chkSelectAll.Visible = false;
                        this.btnSelectAll.Enabled = false;
                        this.txtDiscountRate.EnableControl = "false";
                        this.txtDiscount.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0107;
                        this.txtPrice.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0108;

                        // Both the reference box and the entry box start at the receipt total,
                        // with the rate at 100.
                        this.txtPrice.ControlValue = this.FactSellMoneyTotal.ToString(SysPara.FormatMoney());
                        this.txtDiscount.EnableControl = "true";
                        // The rate is written to the inner text box directly, the same way
                        // txtDiscount_Leave updates it.
                        this.txtDiscountRate.TextBox.Text = "100.00";
                        this.txtDiscount.ControlValue = this.FactSellMoneyTotal.ToString(SysPara.FormatMoney());

                        // Totals use the money format instead of the price format while this mode
                        // is active.
                        this.txtDiscount.Format = SysPara.FormatMoney();
                        this.txtPrice.Format = SysPara.FormatMoney();
                        this.txtDiscount.Select();
                        this.txtDiscount.Focus();
                        this.btnDiscountRate.Checked = false;
                        this.btnDiscountPrice.Checked = false;
                        this.btnDiscountMoney.Checked = false;
                        this.btnWholeDiscount.Checked = true;
                        break;
                }
                // Forces a redraw so the styled buttons show their new Checked state.
                Refresh();
            }

        }
        /// <summary>
        /// The four styled buttons select their mode by clearing the other radios before checking
        /// their own, so each change of mode fires one CheckedChanged with Checked true.
        /// </summary>
        private void button1_Click(object sender, System.EventArgs e)
        {
            this.rdDiscountPrice.Checked = false;
            this.rdDiscountMoney.Checked = false;
            this.rdWholeDiscount.Checked = false;
            this.rdDiscountRate.Checked = true;
            ResetToolTips();
        }

        private void button2_Click(object sender, System.EventArgs e)
        {
            this.rdDiscountRate.Checked = false;
            this.rdDiscountMoney.Checked = false;
            this.rdWholeDiscount.Checked = false;
            this.rdDiscountPrice.Checked = true;
            ResetToolTips();
        }

        private void button3_Click(object sender, System.EventArgs e)
        {
            this.rdDiscountRate.Checked = false;
            this.rdDiscountPrice.Checked = false;
            this.rdWholeDiscount.Checked = false;
            this.rdDiscountMoney.Checked = true;
            ResetToolTips();
        }

        private void button4_Click(object sender, System.EventArgs e)
        {
            this.rdDiscountRate.Checked = false;
            this.rdDiscountPrice.Checked = false;
            this.rdDiscountMoney.Checked = false;
            this.rdWholeDiscount.Checked = true;
            ResetToolTips();
        }
        /// <summary>
        /// Copies each box's current caption into its tooltip, so tooltips follow the captions
        /// changed by the whole-receipt mode.
        /// </summary>
        private void ResetToolTips()
        {
            this.txtPrice.ToolTips = this.txtPrice.Caption;
            this.txtDiscount.ToolTips = this.txtDiscount.Caption;
            this.txtMoney.ToolTips = this.txtMoney.Caption;
            this.txtDiscountRate.ToolTips = this.txtDiscountRate.Caption;
        }
        /// <summary>
        /// Keeps the select-all button's text in step with the checkbox whichever of the two
        /// changed it.
        /// </summary>
        private void chkSelectAll_CheckedChanged(object sender, EventArgs e)
        {
            if (this.chkSelectAll.Checked)
            {
                btnSelectAll.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0087;
            }
            else
            {
                btnSelectAll.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text;
            }
        }
        /// <summary>
        /// The button's own text serves as its state: while it shows the "switch to all rows"
        /// resource text, a click checks the box, and otherwise it unchecks it.
        /// </summary>
        private void btnSelectAll_Click(object sender, EventArgs e)
        {
            UFIDA.Retail.Components.UButton btn = sender as UFIDA.Retail.Components.UButton;
            if (null == btn)
                return;
            if (btn.Text == UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text)
            {
                this.chkSelectAll.Checked = true;
                btn.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0087;
            }
            else
            {
                this.chkSelectAll.Checked = false;
                btn.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text;
            }
        }
        /// <summary>
        /// Applies the optional images and text color to a button; an empty name skips that image,
        /// and a background image resizes the button to the image size.
        /// </summary>
        private void SetBtnStyle(ref  UFIDA.Retail.Components.UButton btn, string imageName,
            string backImage, string mousedownImage, Color fontColor)
        {
            if (!imageName.Equals(""))
            {
                Image image = getImage(imageName);
                btn.Image = image;
            }
            if (!backImage.Equals(""))
            {
                Image image = getImage(backImage);
                btn.BackgroundImage = image;
                btn.Size = new Size(image.Width, image.Height);
            }
            if (!mousedownImage.Equals(""))
            {
                Image image = getImage(mousedownImage);
                btn.MouseDownBackgroundImage = image;
            }
            btn.ForeColor = fontColor;
        }

        /// <summary>
        /// Loads an image from the Images folder next to the startup folder; a startup folder X\bin
        /// gives X\Images\formBtn.png.
        /// </summary>
        public Image getImage(string ImageName)
        {
            DirectoryInfo dir = new DirectoryInfo(Application.StartupPath);
            string path = System.IO.Path.Combine(System.IO.Path.Combine(dir.Parent.FullName, "Images"), ImageName);
            // A missing file makes the Bitmap constructor throw, which would abort the constructor
            // that calls this.
            Image objImage = new Bitmap(path);

            return objImage;
        }

        /// <summary>
        /// 应用UI文字
        /// </summary>
        private void ApplyUIText()
        {
            // Every designer text is replaced by its resource string; the constructor calls this
            // before styling buttons and copying tooltips.
            this.rdDiscountMoney.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_rdDiscountMoney_Text;
            this.rdDiscountPrice.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_rdDiscountPrice_Text;
            this.rdDiscountRate.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_rdDiscountRate_Text;
            this.label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_label1_Text;
            this.rdWholeDiscount.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_rdWholeDiscount_Text;
            this.txtMoney.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtMoney_Caption;
            this.txtMoney.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtMoney_ToolTips;
            this.txtDiscount.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtDiscount_Caption;
            this.txtDiscount.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtDiscount_ToolTips;
            this.txtDiscountRate.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_Caption;
            this.txtDiscountRate.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtDiscountRate_ToolTips;
            this.txtPrice.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtPrice_Caption;
            this.txtPrice.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_txtPrice_ToolTips;
            this.chkSelectAll.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Caption;
            this.chkSelectAll.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_chkSelectAll_Text;
            this.chkSelectAll.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_chkSelectAll_ToolTips;
            this.btnCancel1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnCancel1_Text;
            this.btnOK1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnOK1_Text;
            this.btnSelectAll.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnSelectAll_Text;
            this.btnWholeDiscount.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnWholeDiscount_Text;
            this.btnDiscountMoney.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnDiscountMoney_Text;
            this.btnDiscountPrice.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnDiscountPrice_Text;
            this.btnDiscountRate.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_btnDiscountRate_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmInputDiscount_Text;
        }
        /// <summary>
        /// On touch-panel installs, opens the on-screen keyboard at the form's left edge just below
        /// it and registers this window with the keyboard.
        /// </summary>
        private void frmInputDiscount_Shown(object sender, EventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point pot = this.Location;
                TouchKeys.KeyboardControl.OpenKeyboard(pot.X, this.Location.Y + this.Height, true, TouchKeys.InputMode.English, SysPara.GetBoolean("IspopVirtkeyboard"));//这里要传递软件盘的位置
                TouchKeys.KeyboardControl.AddParentHandle(this.Handle);
            }
        }
        /// <summary>
        /// Unregisters the window from the keyboard, pairing the registration made when the form
        /// was shown.
        /// </summary>
        private void frmInputDiscount_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                TouchKeys.KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }

        #endregion


    }
}
