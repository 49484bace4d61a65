/*
 * Collects the return details for one receipt line (list price, refund price, quantity, amount,
 * return reason, original sale date and memo) in a modal touch-panel dialog. The caller passes the
 * current line values as XML attributes in Tag. frmReimbursement_Load parses them into the m_Item*
 * fields and fills the controls. Leave and validation handlers then keep price, quantity and
 * amount consistent with each other. On OK the validated values are written back into Tag as a new
 * XML string, blnOK is set, and the form closes. While the form is active it listens to a digital
 * scale and writes net weight into the quantity box.
 */
using System;
using System.Xml;
using System.Text;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Discount;
using UFIDA.Retail.NPos.DigitalScale;

namespace UFIDA.Retail.RetailReceipt
{
    public class frmReimbursement : UFormBase
    {
        /// <summary>
        /// 电子称
        /// </summary>
        public IDigitalScale digitalScale;
     
        /// <summary>
        /// Set from the IsSaving attribute in Tag; when true, Form_Shown locks the price, quantity,
        /// list price and date controls so only the reason, memo and amount stay editable.
        /// </summary>
        private bool isSaving = false;
        #region 变量定义
        private UTextInfo txtMemo;
        private UNumbericText txtQuantity;

        private UNumbericText txtPrice;
        private ExDatePicker dateOldSell;
        private bool m_blnOK;
        private double m_ItemPrice;
        private double m_ItemQuotePrice;
        private double m_ItemQuantity;
        private double m_ItemMoney;
        private string m_ItemMemo = "";
        private string m_ItemBackNoteID = "";
        private string m_OldSellDate ="";
        /// <summary>
        /// True when the line comes from referenced data. It skips price validation, locks the list
        /// price and date, and caps quantity by m_ReferQuantity.
        /// </summary>
        private bool isReferData = false;
        /// <summary>
        /// Refer quantity and price come from the caller's XML. When ItemReferPrice is 0, Load
        /// falls back to ItemQuantity and ItemPrice, and the quantity leave handler uses
        /// m_ReferPrice to recompute the amount.
        /// </summary>
        private double m_ReferQuantity = 0;
        private double m_ReferPrice = 0;
        private bool isECOrderBack = false;  //是否商城退货
        private URefControl cboBackType;
        private UNumbericText txtQuotePrice;
        private UNumbericText txtMoney;
        /// <summary>
        /// Set when the user changes the amount directly. While it is true, the price is derived
        /// from amount and quantity instead of the amount being recomputed from price.
        /// </summary>
        private bool IsChangeMoney = false; 
        private System.ComponentModel.Container components;


        private string m_fintSaleType = "0";//销售类型

        #endregion

        /// <summary>
        /// Set by the TextChanged handlers wired in InitForm and cleared at the end of Load, so
        /// they start false once the controls have been filled; they decide which formula the
        /// quantity leave handler uses.
        /// </summary>
        private bool isQuantityChanged = false;
        private bool isPriceChanged = false;
        /// <summary>
        /// The order matters here: controls are created, then captions are localized, then InitForm
        /// wires extra handlers, and the scale instance is created last; the scale is only used
        /// once Activated fires.
        /// </summary>
        public frmReimbursement()
            : base()
        {
            InitializeComponent();

            //应用资源文件
            ApplyUIText();

            this.InitForm();
            //实例化电子称
            digitalScale = DigitalScaleFactory.GetInstanceByType();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 属性
        /// <summary>
        /// Read by the caller after the dialog closes: true only when btnOK_Click passed all
        /// checks, false after Cancel.
        /// </summary>
        public bool blnOK
        {
            get
            {
                return m_blnOK;
            }
            set
            {
                m_blnOK = value;
            }
        }

        /// <summary>
        /// 销售类型
        /// </summary>
        public string fintSaleType
        {
            set { m_fintSaleType = value; }
            get { return m_fintSaleType; }
        }

        public double ItemPrice
        {
            get
            {
                return m_ItemPrice;
            }
            set
            {
                m_ItemPrice = value;
            }
        }

        public string OldSellDate
        {
            get
            {
                return m_OldSellDate;
            }
            set
            {
                m_OldSellDate = value;
            }
        }

        public double ItemMoney
        {
            get
            {
                return m_ItemMoney;
            }
            set
            {
                m_ItemMoney = value;
            }
        }

        public double ItemQuotePrice
        {
            get
            {
                return this.m_ItemQuotePrice;
            }
            set
            {
                m_ItemQuotePrice = value;
            }
        }

        public double ItemQuantity
        {
            get
            {
                return m_ItemQuantity;
            }
            set
            {
                m_ItemQuantity = value;
            }
        }

        public string ItemMemo
        {
            get
            {
                return m_ItemMemo;
            }
            set
            {
                m_ItemMemo = value;
            }
        }
        public string ItemBackNoteID
        {
            get
            {
                return m_ItemBackNoteID;
            }
            set
            {
                m_ItemBackNoteID = value;
            }
        }
        #endregion
        #region GUI代码
        /// <summary>
        /// Builds the layout and wires most event handlers; the quantity and amount boxes use
        /// TextLeave handlers, which carry the recalculation logic.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtMemo = new UTextInfo();
            this.txtQuantity = new UNumbericText();
            this.txtPrice = new UNumbericText();
            this.cboBackType = new UFIDA.Retail.Components.URefControl();
            this.txtQuotePrice = new UNumbericText();
            this.dateOldSell = new ExDatePicker();
            this.txtMoney = new UNumbericText();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.txtQuantity);
            this.MainPanel.Controls.Add(this.txtPrice);
            this.MainPanel.Controls.Add(this.txtMemo);
            this.MainPanel.Controls.Add(this.cboBackType);
            this.MainPanel.Controls.Add(this.txtQuotePrice);
            this.MainPanel.Controls.Add(this.dateOldSell);
            this.MainPanel.Controls.Add(this.txtMoney);
            this.MainPanel.Size = new System.Drawing.Size(343, 291);

            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(289, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(185, 8);
            this.btnCancel.TabIndex = 8;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(87, 8);
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 319);
            this.BottomPanel.Size = new System.Drawing.Size(351, 57);
            // 
            // txtMemo
            // 
            this.txtMemo.AllowChars = "";
            this.txtMemo.AllowSpace = false;
            this.txtMemo.AutoCaptionWidth = false;
            this.txtMemo.AutoTitleWidth = "False";
            this.txtMemo.BackColor = Color.Transparent;
            this.txtMemo.BackText = null;
            this.txtMemo.BorderColor = System.Drawing.Color.Silver;
            this.txtMemo.Caption = "备注:";
            this.txtMemo.CaptionBackColor = System.Drawing.Color.Transparent;
            this.txtMemo.ColSpan = 1;
            this.txtMemo.DenyChars = "";
            this.txtMemo.EnableControl = "True";
            this.txtMemo.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtMemo.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtMemo.GotFocusBorderColor = System.Drawing.Color.Silver;
            this.txtMemo.InincludedSQL = "";
            this.txtMemo.Location = new System.Drawing.Point(19, 246);
            this.txtMemo.Name = "txtMemo";
            this.txtMemo.QueryValue = "";
            this.txtMemo.Size = new System.Drawing.Size(295, 31);
            this.txtMemo.TabIndex = 6;
            this.txtMemo.TextDataType = "text";
            this.txtMemo.TextImeMode = "NoControl";
            this.txtMemo.TextMaxLen = "50";
            this.txtMemo.ToolTips = "备    注:";
            this.txtMemo.Validation = false;
            // 
            // txtQuantity
            // 
            this.txtQuantity.AllowNull = false;
            this.txtQuantity.AutoCaptionWidth = false;
            this.txtQuantity.BackColor = Color.White;
            this.txtQuantity.Caption = "数量:";
            this.txtQuantity.ColSpan = 1;
            this.txtQuantity.ControlValue = "0.00";
            this.txtQuantity.EnableControl = "True";
            this.txtQuantity.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtQuantity.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtQuantity.Format = "0.00";
            this.txtQuantity.IsTouchPanelStyle = true;
            this.txtQuantity.Location = new System.Drawing.Point(17, 102);
            this.txtQuantity.MaxValue = 2147483647;
            this.txtQuantity.MinValue = -2147483648;
            this.txtQuantity.Name = "txtQuantity";
            this.txtQuantity.QueryValue = "0.00";
            this.txtQuantity.Size = new System.Drawing.Size(297, 33);
            this.txtQuantity.TabIndex = 2;
            this.txtQuantity.TextBackColor = System.Drawing.Color.White;
            this.txtQuantity.TextBorderColor = System.Drawing.Color.Silver;
            this.txtQuantity.TextColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtQuantity.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtQuantity.TextMaxLen = "15";
            this.txtQuantity.ToolTips = "数    量:";
            this.txtQuantity.Validated += new EventHandler(txtQuantity_Validated);
            this.txtQuantity.TextLeave += new CustomEventHandler(txtQuantity_TextLeave);
            // 
            // txtPrice
            //
            this.txtPrice.AllowNull = false;
            this.txtPrice.AutoCaptionWidth = false;
            this.txtPrice.BackColor = Color.White;
            this.txtPrice.Caption = "实退价:";
            this.txtPrice.ColSpan = 1;
            this.txtPrice.ControlValue = "0.00";
            this.txtPrice.EnableControl = "True";
            this.txtPrice.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtPrice.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtPrice.Format = "0.00";
            this.txtPrice.IsTouchPanelStyle = true;
            this.txtPrice.Location = new System.Drawing.Point(17, 63);
            this.txtPrice.MaxValue = 2147483647;
            this.txtPrice.MinValue = -2147483648;
            this.txtPrice.Name = "txtPrice";
            this.txtPrice.QueryValue = "0.00";
            this.txtPrice.Size = new System.Drawing.Size(297, 33);
            this.txtPrice.TabIndex = 1;
            this.txtPrice.TextBackColor = System.Drawing.Color.White;
            this.txtPrice.TextBorderColor = System.Drawing.Color.Silver;
            this.txtPrice.TextColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtPrice.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtPrice.TextMaxLen = "15";
            this.txtPrice.ToolTips = "实退价";
            this.txtPrice.Validated += new EventHandler(txtPrice_Validated);
            // 
            // cboBackType
            // 
            this.cboBackType.AllowExclude = false;
            this.cboBackType.AllowNull = false;
            this.cboBackType.AlwaysShowSelForm = false;
            this.cboBackType.AutoCaptionWidth = false;
            this.cboBackType.AutoTrim = true;
            this.cboBackType.BackColor = Color.White;
            this.cboBackType.BackText = "";
            this.cboBackType.Caption = "退货原因:";
            this.cboBackType.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.cboBackType.ClearTextWhenLeave = "true";
            this.cboBackType.ColSpan = 1;
            this.cboBackType.ControlValue = "";
            this.cboBackType.CustomDataGridDoubleClick = false;
            this.cboBackType.CustomSQL = null;
            this.cboBackType.CustomWhereCondition = null;
            this.cboBackType.EnableControl = "True";
            this.cboBackType.FillControlOnTextLeave = true;
            this.cboBackType.FocusOnFilter = false;
            this.cboBackType.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.cboBackType.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.cboBackType.Format = null;
            this.cboBackType.FormatType = null;
            this.cboBackType.IgnoreTextChange = false;
            this.cboBackType.InincludedSQL = "";
            this.cboBackType.InitControlValueSQL = null;
            this.cboBackType.IsExclude = false;
            this.cboBackType.IsGetNameByID = false;
            this.cboBackType.IsShowType = false;
            this.cboBackType.IsTouchPanelStyle = true;
            this.cboBackType.LMark = "";
            this.cboBackType.Location = new System.Drawing.Point(19, 180);
            this.cboBackType.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.cboBackType.MaxSelectCount = 2147483647;
            this.cboBackType.MultiSelect = 0;
            this.cboBackType.Name = "cboBackType";
            this.cboBackType.Operator = "";
            this.cboBackType.PageNumber = null;
            this.cboBackType.ParentCondition = "";
            this.cboBackType.ParserParentCondition = "";
            this.cboBackType.QueryValue = "{##}{##}";
            this.cboBackType.RefElementHeight = 60;
            this.cboBackType.RefElementWidth = 80;
            this.cboBackType.RefID = "";
            this.cboBackType.RefName = "";
            this.cboBackType.RefNo = "";
            this.cboBackType.ResultXMl = "";
            this.cboBackType.RMark = "";
            this.cboBackType.SelectedDataSet = null;
            this.cboBackType.SelectedPanelHeight = 100;
            this.cboBackType.SelectedPanelVisible = false;
            this.cboBackType.SelectForm = null;
            this.cboBackType.SelectFormHeight = 480;
            this.cboBackType.SelectFormWidth = 640;
            this.cboBackType.ShowBtnClear = true;
            this.cboBackType.ShowFilterCondition = true;
            this.cboBackType.Size = new System.Drawing.Size(295, 33);
            this.cboBackType.TabIndex = 4;
            this.cboBackType.TempalteID = "";
            this.cboBackType.TextMaxLen = "256";
            this.cboBackType.ToolTips = "退货原因";
            this.cboBackType.TypeTemplateID = "";
            this.cboBackType.UseTextValue = false;
            // 
            // txtQuotePrice
            // 
            this.txtQuotePrice.AllowNull = false;
            this.txtQuotePrice.AutoCaptionWidth = false;
            this.txtQuotePrice.BackColor = Color.White;
            this.txtQuotePrice.Caption = "零售价:";
            this.txtQuotePrice.ColSpan = 1;
            this.txtQuotePrice.ControlValue = "0.00";
            this.txtQuotePrice.EnableControl = "True";
            this.txtQuotePrice.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtQuotePrice.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtQuotePrice.Format = "0.00";
            this.txtQuotePrice.IsTouchPanelStyle = true;
            this.txtQuotePrice.Location = new System.Drawing.Point(17, 24);
            this.txtQuotePrice.MaxValue = 2147483647;
            this.txtQuotePrice.MinValue = -2147483648;
            this.txtQuotePrice.Name = "txtQuotePrice";
            this.txtQuotePrice.QueryValue = "0.00";
            this.txtQuotePrice.Size = new System.Drawing.Size(297, 33);
            this.txtQuotePrice.TabIndex = 0;
            this.txtQuotePrice.TabStop = false;
            this.txtQuotePrice.TextBackColor = System.Drawing.Color.White;
            this.txtQuotePrice.TextBorderColor = System.Drawing.Color.Silver;
            this.txtQuotePrice.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtQuotePrice.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtQuotePrice.TextMaxLen = "15";
            this.txtQuotePrice.ToolTips = "零售价";
            this.txtQuotePrice.Validated += new EventHandler(txtQuotePrice_Validated);
            // 
            // dateOldSell
            // 
            this.dateOldSell.AutoCaptionWidth = false;
            this.dateOldSell.AutoTitleWidth = "False";
            this.dateOldSell.BackColor = Color.White;
            this.dateOldSell.Caption = "原销售日期：";

            this.dateOldSell.Checked = "False";
            this.dateOldSell.ColSpan = 1;
            this.dateOldSell.DateFormat = "yyyy-MM-dd";
            this.dateOldSell.EnableControl = "True";
            this.dateOldSell.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.dateOldSell.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.dateOldSell.Format = "yyyy-MM-dd";
            this.dateOldSell.IsTouchPanelStyle = false;
            this.dateOldSell.LastTime = "False";
            this.dateOldSell.Location = new System.Drawing.Point(17, 219);
            this.dateOldSell.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.dateOldSell.Name = "dateOldSell";
            this.dateOldSell.QueryValue = "";
            this.dateOldSell.ReturnValueFormat = "yyyy-MM-dd";
            this.dateOldSell.ShowCheckBox = "True";
            this.dateOldSell.Size = new System.Drawing.Size(297, 21);
            this.dateOldSell.TabIndex = 5;
            this.dateOldSell.TextMaxLen = "";
            this.dateOldSell.ToolTips = "原销售日期";
            this.dateOldSell.Leave += new System.EventHandler(this.dateOldSell_Leave);
            // 
            // txtMoney
            // 
            this.txtMoney.AllowNull = false;
            this.txtMoney.AutoCaptionWidth = false;
            this.txtMoney.BackColor = Color.White;
            this.txtMoney.Caption = "金额:";
            this.txtMoney.ColSpan = 1;
            this.txtMoney.ControlValue = "0.00";
            this.txtMoney.EnableControl = "True";
            this.txtMoney.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold);
            this.txtMoney.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtMoney.Format = "0.00";
            this.txtMoney.IsTouchPanelStyle = true;
            this.txtMoney.Location = new System.Drawing.Point(17, 141);
            this.txtMoney.MaxValue = 2147483647;
            this.txtMoney.MinValue = -2147483648;
            this.txtMoney.Name = "txtMoney";
            this.txtMoney.QueryValue = "0.00";
            this.txtMoney.Size = new System.Drawing.Size(297, 33);
            this.txtMoney.TabIndex = 3;
            this.txtMoney.TextBackColor = System.Drawing.Color.White;
            this.txtMoney.TextBorderColor = System.Drawing.Color.Silver;
            this.txtMoney.TextColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.txtMoney.TextGotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.txtMoney.TextMaxLen = "15";
            this.txtMoney.ToolTips = "金    额:";
            this.txtMoney.Validated += new EventHandler(txtMoney_Validated);
            this.txtMoney.TextLeave += new CustomEventHandler(txtMoney_TextLeave);
            // 
            // frmReimbursement
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(351, 376);
            this.ControlBox = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmReimbursement";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "退货信息录入";
            this.Deactivate += new System.EventHandler(this.frmReimbursement_Deactivate);
            this.Load += new System.EventHandler(this.frmReimbursement_Load);
            this.Activated += new System.EventHandler(this.frmReimbursement_Activated);
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
        #region 初始化函数
        /// <summary>
        /// 初始化
        /// </summary>
        private void InitForm()
        {
            // Shown opens the on-screen keyboard and FormClosed releases it, so the two handlers
            // are always registered together.
            this.Shown += this.Form_Shown;
            this.FormClosed += Form_FormClosed;

            // Points the reason lookup at the return-note template; Load later fills ControlValue
            // and RefName from the caller's reason ID.
            RetailTools.SetRefControlType(ref cboBackType);
            this.cboBackType.TempalteID = "Ref_BackNotes";
        
            this.txtMemo.TextBox.GotFocusBorderColor = Color.FromArgb(255, 144, 0);
            // The list price format comes from system settings here; the other numeric boxes get
            // theirs in Load.
            this.txtQuotePrice.Format = SysPara.FormatPrice();
            this.dateOldSell.lblCaption.ForeColor = System.Drawing.Color.FromArgb(87, 86, 86);
            this.dateOldSell.IsTouchPanelStyle = true;
            this.txtPrice.EnableControl = "true";
            this.txtQuantity.EnableControl = "true";
            this.txtMoney.EnableControl = "true";
            this.txtMemo.EnableControl = "true";

            // These handlers only set flags, and the leave handlers read them later.
            this.txtQuantity.TextChanged += txtQuantity_TextChanged;
            this.txtPrice.TextChanged += txtPrice_TextChanged;
        }

        void txtPrice_TextChanged(object sender, gerenalEventAgrs e)
        {
            isPriceChanged = true;
        }


        void txtQuantity_TextChanged(object sender, gerenalEventAgrs e)
        {
            isQuantityChanged = true;
        }
        #endregion
        #region 事件
        #region 按钮事件
        /// <summary>
        /// 退货窗口确定按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // When the BackNotesMustInput setting is on and no reason is chosen, IsBackIDNull has
            // already shown the message, so the click just stops.
            if (IsBackIDNull)
            {
                return;
            }

            // Normalizes the list price box to a non-negative value before it is read below.
            txtQuotePrice_Validated(null, null);

            // If the amount was edited, the price is re-derived from amount and quantity through
            // ItemData.Mod. Otherwise, for non-referenced lines the typed price is taken, and
            // referenced lines keep the price they were loaded with.
            if (IsChangeMoney)
            {
                m_ItemPrice = ItemData.Mod(m_ItemMoney, m_ItemQuantity);
            }
            else if (!isReferData)
            {
                m_ItemPrice = Tools.GetDblColumnValue(txtPrice.ControlValue);
            }

            // Checks run in a fixed order, and each failure focuses the offending box and returns
            // without closing, leaving blnOK unchanged.
            m_ItemQuotePrice = Tools.GetDblColumnValue(txtQuotePrice.ControlValue);

            //只有在有原销售日期情况下才格式化
            if (!dateOldSell.ControlValue.Equals(""))
            {
                DateTime dtemp = DateTime.Now;

                // A date that does not parse clears m_OldSellDate instead of blocking the save; an
                // empty date leaves the previous value untouched.
                if (DateTime.TryParse(dateOldSell.ControlValue, out dtemp))
                {
                    m_OldSellDate = dtemp.ToString(SysPara.FormatDate());
                }
                else
                {
                    m_OldSellDate = "";
                }
            }
           
            //退货单价不能为空且不能小于0
            if (m_ItemQuotePrice > 10000000)
            {
                ItemData.MessageBox("退换货", "THH0005");
                ((Control)txtQuotePrice).Focus();
                ((Control)txtQuotePrice).Select();
                return;
            }
            // A zero or negative list price is allowed only for referenced lines and mall-order
            // returns. Values above 10,000,000 are always rejected, with the same message for list
            // price, price and quantity.
            if (m_ItemQuotePrice <= 0 && !isReferData && !isECOrderBack)
            {
                ItemData.MessageBox("退换货", "THH0011");
                ((Control)txtQuotePrice).Focus();
                ((Control)txtQuotePrice).Select();
                return;
            }

            //添加检查
            if (m_ItemPrice > 10000000)
            {
                ItemData.MessageBox("退换货", "THH0005");
                ((Control)txtPrice).Focus();
                ((Control)txtPrice).Select();
                return;
            }
           
            //单价不能小于0
            if (m_ItemPrice < 0)
            {
                ItemData.MessageBox("退换货", "THH0006");
                ((Control)txtPrice).Focus();
                ((Control)txtPrice).Select();
                return;
            }

            // Quantity is re-read from the box here, after the price checks, so the limits below
            // test what the user last typed.
            m_ItemQuantity = Tools.GetDblColumnValue(txtQuantity.ControlValue);

            if (m_ItemQuantity > 10000000)
            {
                ItemData.MessageBox("退换货", "THH0005");
                ((Control)txtQuantity).Focus();
                ((Control)txtQuantity).Select();
                return;
            }
            //数量不能为0
            if (m_ItemQuantity == 0)
            {
                ItemData.MessageBox("退换货", "THH0008");
                ((Control)txtQuantity).Focus();
                ((Control)txtQuantity).Select();
                return;
            }
            // PriceValidate recomputes the amount from price and quantity and rejects a price
            // above the absolute list price.
            if (!PriceValidate())
            {
                return;
            }

            m_ItemMemo = txtMemo.ControlValue;
            m_ItemBackNoteID = cboBackType.ControlValue;
            m_blnOK = true;
            // The result is an XML element whose attributes mirror the input XML's names, so the
            // caller can read it back the same way.
            StringBuilder sbTag = new StringBuilder();
            sbTag.Append("<Data  ");
            sbTag.Append(" ItemQuantity ='" + ItemQuantity.ToString(SysPara.FormatQuantity()) + "' ");
            // Unlike the other numbers, the price is written with default ToString formatting, so
            // it keeps full precision instead of the price format.
            sbTag.Append(" ItemPrice ='" + ItemPrice.ToString() + "' ");
            sbTag.Append(" ItemQuotePrice ='" + ItemQuotePrice.ToString(SysPara.FormatPrice()) + "' ");
            sbTag.Append("ItemMoney ='" + ItemMoney.ToString(SysPara.FormatMoney()) + "' ");
            sbTag.Append(" ItemMemo ='" + ItemMemo.ToString() + "' ");
            sbTag.Append(" OldSellDate ='" + OldSellDate + "' ");
            // Reported as true if the amount was edited directly or the price text changed since
            // Load.
            sbTag.Append(" IsChangeMoney ='" + (IsChangeMoney | isPriceChanged).ToString() + "' ");
            // Also stores the reason ID in the shared ItemData.backID as a side effect of saving.
            ItemData.backID = ItemBackNoteID.ToString();
            sbTag.Append(" ItemBackNoteID ='" + ItemData.backID + "'> ");
            sbTag.Append(" </Data>");
            Tag = sbTag.ToString();
            this.Close();
        }

        /// <summary>
        /// Property with a side effect: reading it shows the "must enter reason" message when it
        /// returns true.
        /// </summary>
        private bool IsBackIDNull
        {
            get
            {
                if (!Tools.GetBoolSysPara("BackNotesMustInput"))
                    return false;
                if (string.IsNullOrEmpty(cboBackType.ControlValue))
                {
                    ItemData.MessageBox("修改数量", "XGSL0013");
                    return true;
                }
                return false;
            }
        }
        /// <summary>
        /// 退货窗口取消按钮事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Closes without touching Tag's content, so the caller sees blnOK false and ignores
            // the result.
            m_blnOK = false;
            this.Close();
        }

        private void frmReimbursement_Load(object sender, System.EventArgs e)
        {
            // Expects these attributes: IsSaving, ItemQuantity, ItemReferQuantity, ItemReferPrice,
            // ItemMoney, ItemPrice, ItemQuotePrice, ItemMemo, ItemBackNoteID, OldSellDate,
            // IsReferData and ECOrderBack; fintSaleType is optional. A missing required attribute
            // throws on .Value.
            if (Tag != null)
            {
                String strXML = (String)Tag;
                // 解决带有特殊字符的XML格式无法解析问题
                if (strXML.Contains("&"))
                    strXML = strXML.Replace("&", "&amp;");
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(strXML);	//加载XML

                XmlNode root = xmlDoc.DocumentElement;
                this.isSaving = Tools.GetBoolColumnValue(root.Attributes["IsSaving"].Value);
                ItemQuantity = Tools.GetDblColumnValue(root.Attributes["ItemQuantity"].Value);
                // Only fintSaleType is optional; when absent, the value set through the property
                // (default "0") stays.
                if (root.Attributes["fintSaleType"] != null)
                {
                    this.m_fintSaleType = root.Attributes["fintSaleType"].Value;
                }
                m_ReferQuantity = Tools.GetDblColumnValue(root.Attributes["ItemReferQuantity"].Value);
                m_ReferPrice = Tools.GetDblColumnValue(root.Attributes["ItemReferPrice"].Value);
                ItemMoney = Tools.GetDblColumnValue(root.Attributes["ItemMoney"].Value);
                ItemPrice = Tools.GetDblColumnValue(root.Attributes["ItemPrice"].Value);
                ItemQuotePrice = Tools.GetDblColumnValue(root.Attributes["ItemQuotePrice"].Value);

              

                // A zero refer price means no reference values were supplied, so the current price
                // and quantity become the reference for later amount recalculation.
                if (m_ReferPrice == 0)
                {
                    m_ReferPrice = ItemPrice;
                    m_ReferQuantity = ItemQuantity;
                }
                ItemMemo = root.Attributes["ItemMemo"].Value;
                ItemBackNoteID = root.Attributes["ItemBackNoteID"].Value;
                OldSellDate = root.Attributes["OldSellDate"].Value;
                // Referenced lines cannot change the original date or list price.
                isReferData = Tools.GetBoolColumnValue(root.Attributes["IsReferData"].Value);
                if (isReferData == true)
                {
                    dateOldSell.Enabled = false;
                    txtQuotePrice.TextBox.TextBox.ReadOnly = true;
                    txtQuotePrice.EnableControl = "false";
                }
                // Mall-order returns lock the amount box and relax the list price check in
                // btnOK_Click.
                if (Tools.GetBoolColumnValue(root.Attributes["ECOrderBack"].Value))
                {
                    txtMoney.TextBox.TextBox.ReadOnly = true;
                    txtMoney.EnableControl = "false";
                    isECOrderBack = true;
                }
            }
            // Tag is cleared so that a cancelled dialog returns an empty string instead of the
            // input XML.
            Tag = "";
            this.txtPrice.Format = SysPara.FormatPrice();
            this.txtMoney.Format = SysPara.FormatMoney();
            this.txtQuantity.Format = SysPara.FormatQuantity();
            this.txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());

            // Amounts are kept negative on this form (a return). For example, an incoming 30 is
            // shown as -30 in the money format.
            if (m_ItemMoney > 0) m_ItemMoney = -m_ItemMoney;
            this.txtMoney.ControlValue = m_ItemMoney.ToString(SysPara.FormatMoney());

            if (!m_OldSellDate.Equals(""))
            {
                this.dateOldSell.Checked = "True";
                this.dateOldSell.ControlValue = Tools.GetDateTime(m_OldSellDate).ToString(SysPara.FormatDate());
            }
            this.txtQuotePrice.ControlValue = m_ItemQuotePrice.ToString(SysPara.FormatPrice());
            this.txtQuantity.ControlValue = m_ItemQuantity.ToString(SysPara.FormatQuantity());
            if (m_ItemMemo != "")
            {
                this.txtMemo.ControlValue = m_ItemMemo;
            }

            // Shows the stored reason by ID, then looks up its display name in BackNotes, doubling
            // single quotes in the ID before it goes into the SQL text.
            if (m_ItemBackNoteID != "")
            {
                this.cboBackType.ControlValue = m_ItemBackNoteID;
                //退货原因
                string strSql = string.Format("SELECT fchrBackNotes FROM BackNotes bn WHERE bn.fchrBackID='{0}'", m_ItemBackNoteID.Replace("'", "''"));
                object fchrBackName = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSql);
                if (fchrBackName != null)
                {
                    this.cboBackType.RefName = fchrBackName.ToString();
                }
            }
            this.txtQuotePrice.Focus();
            // Both flags are cleared last, because filling the boxes above may raise TextChanged;
            // from here on they reflect user edits only.
            isQuantityChanged = false;
            isPriceChanged = false;
        }



        /// <summary>
        /// ///单价失去焦点修改
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtPrice_Leave(object sender, EventArgs e)
        {
            // Forces the typed price to be non-negative and reformats it. For example, -12.5
            // becomes 12.50 in a two-decimal price format.
            m_ItemPrice = Tools.GetDblColumnValue(txtPrice.ControlValue);
            if (m_ItemPrice < 0)
            {
                m_ItemPrice = -m_ItemPrice;
            }
            txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());
        }
        private void frmReimbursement_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Escape cancels exactly like btnCancel_Click, leaving blnOK false.
            if (e.KeyValue == (int)Keys.Escape)
            {
                m_blnOK = false;
                this.Close();
            }
        }

        private void txtQuantity_Validated(object sender, EventArgs e)
        {
        }

        private void txtPrice_Validated(object sender, EventArgs e)
        {
            // Referenced lines keep their loaded price, so no recalculation happens. Otherwise a
            // price edit cancels any amount-first mode.
            if (isReferData)
                return;
            PriceValidate();
            IsChangeMoney = false;
        }

        /// <summary>
        /// 价格校验
        /// </summary>
        private bool PriceValidate()
        {
            // Skipped when focus has moved to Cancel or Close, so leaving a box to dismiss the
            // form raises no price error. The true result then lets btnOK_Click continue.
            if (!btnCancel.Focused && !btnClose.Focused)
            {
                if (isReferData)
                    return true;

                // blnChange records whether the typed price differs from m_ItemPrice; the amount
                // is recalculated only in that case.
                bool blnChange = true;

                txtQuotePrice_Validated(null, null);

                if (m_ItemPrice == Tools.GetDblColumnValue(txtPrice.ControlValue))
                {
                    blnChange = false;
                }

                m_ItemPrice = Tools.GetDblColumnValue(txtPrice.ControlValue);
                if (m_ItemPrice < 0)
                {
                    m_ItemPrice = -m_ItemPrice;
                }

                //不可退退货单时，控制
                if (!isReferData && m_ItemPrice > Math.Abs(ItemQuotePrice))
                {
                    // The refund price may not exceed the list price in absolute value. For
                    // example, list price 20 and typed price 25 is rejected and the price text is
                    // selected for re-entry.
                    ItemData.MessageBox("退换货", "THH0019");
                    ((Control)txtPrice).Focus();
                    txtPrice.TextBox.TextBox.SelectAll();
                    return false;
                }

                txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());
                // When the amount was entered directly, it is kept; otherwise a changed price sets
                // amount = price × quantity. For example, price 5 and quantity -2 give -10.
                if (!IsChangeMoney)
                {
                    if (blnChange)
                        m_ItemMoney = m_ItemPrice * m_ItemQuantity;
                }
                txtMoney.ControlValue = m_ItemMoney.ToString(SysPara.FormatMoney());
            }
            return true;
        }

        private void dateOldSell_Leave(object sender, EventArgs e)
        {
            // An empty date is accepted as "no original sale date".
            string strDate = dateOldSell.ControlValue.Trim();
            if (strDate.Equals(""))
            {
                return;
            }
            try
            {
                DateTime dtemp = Tools.GetDateTime(strDate);
                m_OldSellDate = dtemp.ToString(SysPara.FormatDate());
                dateOldSell.ControlValue = dtemp.ToString(SysPara.FormatDate());
                // A future date only warns and refocuses; the value is still stored in
                // m_OldSellDate.
                if (dtemp.CompareTo(DateTime.Now).Equals(1))
                {
                    ItemData.MessageBox("退换货", "THH0009");
                    ((Control)dateOldSell).Focus();
                    ((Control)dateOldSell).Select();
                }
            }
            catch
            {
                // Tools.GetDateTime throwing is treated as an unreadable date; m_OldSellDate keeps
                // its previous value.
                ItemData.MessageBox("退换货", "THH0010");
                ((Control)dateOldSell).Focus();
                ((Control)dateOldSell).Select();
            }
        }
       
        private void Form_Shown(object sender, EventArgs e)
        {
            // The on-screen keyboard is only used in touch-panel mode, and its handle registration
            // is undone in Form_FormClosed.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                System.Drawing.Rectangle rect = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea;
                if (rect.Height <= 600)
                {
                    // On short screens the form moves up so the keyboard fits below it. For
                    // example, with a working-area height of 600 and form height 376, Y = (600 −
                    // 376 − 184) / 2 = 20.
                    this.Location = new System.Drawing.Point(this.Location.X, (Screen.PrimaryScreen.WorkingArea.Height - this.Height - 184) / 2);

                    var point = this.Location;

                    KeyboardControl.OpenKeyboard(point.X, this.Location.Y + this.Height, true,

                                                    InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));

                    KeyboardControl.AddParentHandle(this.Handle);
                }
                else
                {
                    // On taller screens the keyboard opens to the right of the form, aligned with
                    // its top.
                    var point = this.Location;
                    KeyboardControl.OpenKeyboard(point.X + this.Width, this.Location.Y, true,
                                                 InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));

                    KeyboardControl.AddParentHandle(this.Handle);
                }
            }
            this.Activate();
            // In normal entry, focus goes to quantity. In saving mode, the price, quantity, list
            // price and date are locked and focus goes to the reason.
            if (!isSaving)
            {
                this.txtQuantity.Focus();
                return;
            }
            this.txtPrice.EnableControl = "false";
            this.txtQuantity.EnableControl = "false";
            this.txtQuotePrice.EnableControl = "false";
            this.dateOldSell.EnableControl = "false";
            this.cboBackType.Select();
            this.cboBackType.Focus();

        }

        private void Form_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(this.Handle);
            }
        }

        #endregion
        #region 值改变事件

        private void txtMoney_Validated(object sender, EventArgs e)
        {
           
        }
        #endregion
        #endregion

        #region  资源文件
        /// <summary>
        /// Replaces the Chinese captions set in InitializeComponent with resource strings; it must
        /// run after InitializeComponent has created the controls.
        /// </summary>
        private void ApplyUIText()
        {
            //初始化资源文件

            this.txtMemo.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtMemo_Caption;

            this.txtMemo.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtMemo_ToolTips;

            this.txtQuantity.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuantity_Caption;

            this.txtQuantity.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuantity_ToolTips;

            this.txtPrice.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtPrice_Caption;

            this.txtPrice.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtPrice_ToolTips;

            this.cboBackType.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_cboBackType_Caption;

            this.cboBackType.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_cboBackType_ToolTips;

            this.txtQuotePrice.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuotePrice_Caption;

            this.txtQuotePrice.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtQuotePrice_ToolTips;

            this.dateOldSell.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_dateOldSell_Caption;

            this.dateOldSell.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_dateOldSell_ToolTips;

            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_btnOK_Text;

            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_btnCancel_Text;

            this.txtMoney.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtMoney_Caption;

            this.txtMoney.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_txtMoney_ToolTips;

            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmReimbursement_Text;
        }

       

        #endregion



        #region 自定义事件

        /// <summary>
        /// 退换货金额控件“TextLeave”事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void txtMoney_TextLeave(object sender, gerenalEventAgrs e)
        {
            // Like PriceValidate, this does nothing when focus has moved to Cancel or Close.
            if (btnCancel.Focused || btnClose.Focused)
                return;
            double value = Tools.GetDblColumnValue(txtMoney.ControlValue);

            // An unchanged magnitude is not an edit. For example, typing 10 when the amount is
            // already -10 is ignored.
            if (Math.Abs(value) == Math.Abs(m_ItemMoney))
            {
                return;
            }
            m_ItemMoney = Tools.GetDblColumnValue(txtMoney.ControlValue);
            // Amounts are stored negative, so a typed 10 becomes -10.
            if (m_ItemMoney > 0)
                m_ItemMoney = -m_ItemMoney;

            txtMoney.ControlValue = m_ItemMoney.ToString(SysPara.FormatMoney());

            // The price is back-computed from amount and quantity, and IsChangeMoney is then set
            // so later price and quantity handling keeps this amount.
            m_ItemPrice = ItemData.Mod(m_ItemMoney, m_ItemQuantity);

            txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());

            isPriceChanged = false;

            IsChangeMoney = true;

            // isPriceChanged is cleared before this call so the derived price is not reported as a
            // manual price edit; the call then runs PriceValidate against the list price and
            // clears IsChangeMoney again.
            txtPrice_Validated(sender, e);
        }

        /// <summary>
        /// 退货数量控件“TextLeave”事件
        /// </summary>
        void txtQuantity_TextLeave(object sender, gerenalEventAgrs e)
        {
            if (btnCancel.Focused || btnClose.Focused )
                return;
            // If the box still shows the stored quantity in the quantity format, the change flag
            // is dropped even though TextChanged fired.
            if (m_ItemQuantity.ToString(SysPara.FormatQuantity()) == txtQuantity.ControlValue)
            {
                isQuantityChanged = false;
            }
            m_ItemQuantity = Tools.GetDblColumnValue(txtQuantity.ControlValue);
            // Return quantities are kept negative, so a typed 3 becomes -3.
            if (m_ItemQuantity > 0)
            {
                m_ItemQuantity = -m_ItemQuantity;
            }
            // For referenced lines, a quantity below m_ReferQuantity is refused. For example, with
            // a refer quantity of -3, typing 5 gives -5 < -3, which is rejected.
            if (isReferData)
            {
                //数量大于可退数量时，控制
                if (m_ItemQuantity < m_ReferQuantity)
                {
                    ItemData.MessageBox("退换货", "THH0015");
                    ((Control)txtQuantity).Focus();
                    txtQuantity.TextBox.TextBox.SelectAll();
                    return;
                }
            }
            if (isQuantityChanged)
            {
                // With no price or amount edit, the amount follows the reference price; otherwise
                // it follows the current price. For example, refer price 12.5 and quantity -2 give
                // -25.
                if (!isPriceChanged && !IsChangeMoney)
                {
                    txtQuantity.ControlValue = m_ItemQuantity.ToString(SysPara.FormatQuantity());

                    m_ItemMoney = m_ReferPrice * m_ItemQuantity;

                    txtMoney.ControlValue = m_ItemMoney.ToString(SysPara.FormatMoney());
                }
                else
                {
                    txtQuantity.ControlValue = m_ItemQuantity.ToString(SysPara.FormatQuantity());

                    m_ItemMoney = m_ItemPrice * m_ItemQuantity;

                    txtMoney.ControlValue = m_ItemMoney.ToString(SysPara.FormatMoney());
                }
                // After a quantity change, the amount is again derived from price, so a later
                // price edit recomputes it.
                IsChangeMoney = false;
            }
        }
        #endregion






        /// <summary>
        /// 激活数字电子称
        /// </summary>
        public void ActiveDigitalScale()
        {
            // Called on every Activated: it opens the port if needed, subscribes, and resets the
            // net weight to zero. The 300 ms sleep blocks the UI thread while the scale settles.
            if (digitalScale != null)
            {
                if (!digitalScale.IsOpen)
                {
                    digitalScale.Open();
                }
                digitalScale.DigitalScaleDataChangeEvent += DigitalScaleDataChangeEvent;
                digitalScale.NetWeight = 0.000M;
                System.Threading.Thread.Sleep(300);
            }

        }
        /// <summary>
        /// 失效数字电子称
        /// </summary>
        public void DeactiveDigitalScale()
        {
            if (digitalScale != null)
            {
               
                // Unsubscribing on Deactivate pairs with the subscription in ActiveDigitalScale,
                // so alternating activation does not stack handlers; the scale is not closed here.
                digitalScale.DigitalScaleDataChangeEvent -= DigitalScaleDataChangeEvent;
            }
        }


        /// <summary>
        /// The delegate is created once and reused to marshal scale events onto the form's thread.
        /// </summary>
        private delegate void DigitalScaleDataChangeDelegate(DigitalScaleEventArgs e);

        private DigitalScaleDataChangeDelegate DigitalScaleDataChangeHandler;

        /// <summary>
        /// 重量数据更改触发
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DigitalScaleDataChangeEvent(object sender, DigitalScaleEventArgs e)
        {
            if (DigitalScaleDataChangeHandler == null)
                DigitalScaleDataChangeHandler = new DigitalScaleDataChangeDelegate(InvokeDigitalData);
            // Scale events may arrive off the UI thread, so Invoke runs InvokeDigitalData on the
            // form's thread and waits for it to finish.
            this.Invoke(DigitalScaleDataChangeHandler, new object[] { e });
        }
        /// <summary>
        /// 赋值
        /// </summary>
        /// <param name="e"></param>
        private void InvokeDigitalData(DigitalScaleEventArgs e)
        {
            // Weight is ignored when the DigitalScaleReadMode setting is "1" or fintSaleType is
            // "1".
            if (Tools.GetStringSysPara("DigitalScaleReadMode") == "1")
            {
                return;
            }
            //退货
            if (this.fintSaleType == "1")
            {
                return;
            }
            // Only a positive net weight is used, written as a negative quantity. For example, a
            // net of 1.25 shows as -1.25 in the quantity format. Setting the text does not itself
            // run the quantity leave recalculation.
            if (Tools.ConvertToDouble(e.Net, 0) > 0)
                this.txtQuantity.ControlValue = (-Math.Abs(Tools.ConvertToDouble(e.Net, 0))).ToString(SysPara.FormatQuantity());
        }

        /// <summary>
        /// Activation and deactivation bracket the scale subscription, so weight is read only while
        /// this form is in front.
        /// </summary>
        private void frmReimbursement_Activated(object sender, EventArgs e)
        {
            this.ActiveDigitalScale();
        }

        private void frmReimbursement_Deactivate(object sender, EventArgs e)
        {
            this.DeactiveDigitalScale();
        }


        /// <summary>
        /// Takes the absolute list price and reformats it. btnOK_Click and PriceValidate also call
        /// it directly, so m_ItemQuotePrice is current before comparisons.
        /// </summary>
        void txtQuotePrice_Validated(object sender, EventArgs e)
        {
            m_ItemQuotePrice = Tools.GetDblColumnValue(txtQuotePrice.ControlValue);
            if (m_ItemQuotePrice < 0)
            {
                m_ItemQuotePrice = -m_ItemQuotePrice;
            }
            txtQuotePrice.ControlValue = m_ItemQuotePrice.ToString(SysPara.FormatPrice());
        }


    }
}
