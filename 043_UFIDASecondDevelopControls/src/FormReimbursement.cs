/*
 * Implements a fixed-size dialog for entering a returned item's retail price, actual price,
 * quantity, return reason, original sale date and memo. Before showing it, the caller may place an
 * XML string in Tag; the Load handler reads that element's attributes into the backing fields and
 * fills the input boxes, then clears Tag. While the user types, the quantity is kept at zero or
 * below and the prices at zero or above, and with reference data the values are checked against
 * the referenced line. btnOK_Click checks the limits again, sets blnOK, writes a Data element back
 * into Tag and closes; Cancel and Escape close with blnOK false. Whenever a field gains focus, the
 * keyboard control is pointed at that field's inner text box.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;

namespace UFIDA.SecondDevelop.Controls
{
    public class FormReimbursement : System.Windows.Forms.Form
    {
        // 输入备注控件
        private UFIDA.Retail.Components.ExTextBox txtMemo;
        // 输入数量控件
        private UFIDA.Retail.Components.ExNumbericText txtQuantity;
        // 输入实销价控件
        private UFIDA.Retail.Components.ExNumbericText txtPrice;
        // 按钮，取消操作功能
        private System.Windows.Forms.Button btnCancel;
        // 按钮， 对给定退货信息备注 ，进行保存功能
        private System.Windows.Forms.Button btnOK;
        // 分割线
        private System.Windows.Forms.Label lblLine;
        // 保存OK是否选中。当取消输入时，OK被置为false
        private bool m_blnOK = false;
        // 商品实销价
        private double m_ItemPrice = 0;
        // 零售价
        private double m_ItemQuotePrice = 0;
        // 商品数量
        private double m_ItemQuantity = 0;

        // 备注内容
        private string m_ItemMemo = "";
        // 备注编码
        private string m_ItemBackNoteID = "";
        // 退货原因列表
        private UFIDA.Retail.Components.ExComboBox cboBackType;
        // 控件实例初始化
        private System.ComponentModel.Container components = null;
        // 原销售日期
        private string m_OldSellDate = "";
        // 原销售日期输入框
        private UFIDA.Retail.Components.ExTextBox txtOldSellDate;

        //参照单据
        private bool isReferData = false;

        //商品原数量
        private double m_ReferQuantity = 0;

        //商品原实销价
        private double m_ReferPrice = 0;

        private UFIDA.Retail.Components.ExNumbericText txtQuotePrice;
        /// <summary>
        /// Keyboard control whose parentControl InsertControl switches to whichever text box has
        /// just gained focus.
        /// </summary>
        private UCKeyBoardQ ucKeyBoardQ1;

        public FormReimbursement()
        {
            // Order matters: the controls must exist before ApplyUIText sets their captions and
            // before InitForm fills the reason list; the designer code wires Enter, Leave and
            // Validated on the wrapper controls, and the lines below add handlers on their inner
            // TextBox.
            InitializeComponent();
            ApplyUIText();
            InitForm();
            this.txtQuantity.TextBox.TextChanged += new System.EventHandler(this.TextBox_TextChanged);
            //商品键盘展示区域
            this.txtOldSellDate.TextBox.MouseDown += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);
            this.txtOldSellDate.TextBox.MouseUp += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);

            this.txtQuantity.TextBox.MouseDown += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);
            this.txtQuantity.TextBox.MouseUp += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);

            this.txtPrice.TextBox.MouseDown += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);
            this.txtPrice.TextBox.MouseUp += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);

            this.txtQuotePrice.TextBox.MouseDown += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);
            this.txtQuotePrice.TextBox.MouseUp += new System.Windows.Forms.MouseEventHandler(this.InsertControl_Mouse);
        }
        /// <summary>
        /// 窗体销毁
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        // 是否确认
        public bool blnOK
        {
            get
            {
                // Stays false until btnOK_Click passes every check, so a caller reading it after
                // the dialog closes can tell confirmation apart from Cancel or Escape.
                return m_blnOK;
            }
            set
            {
                m_blnOK = value;
            }
        }
        // 商品实销价输入框 实销价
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

        // 原销售日期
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
        // 零售价输入框 零售价
        public double ItemQuotePrice
        {
            get
            {
                return m_ItemQuotePrice;
            }
            set
            {
                m_ItemQuotePrice = value;
            }
        }


        // 商品数量输入框 数量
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

        // 备注输入框 备注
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

        // 退货原因编码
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


        /// <summary>
        /// Designer layout; btnCancel carries DialogResult.Cancel, while btnOK has none and closes
        /// the form itself through Close.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtMemo = new UFIDA.Retail.Components.ExTextBox();
            this.txtQuantity = new UFIDA.Retail.Components.ExNumbericText();
            this.txtPrice = new UFIDA.Retail.Components.ExNumbericText();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.lblLine = new System.Windows.Forms.Label();
            this.cboBackType = new UFIDA.Retail.Components.ExComboBox();
            this.txtQuotePrice = new UFIDA.Retail.Components.ExNumbericText();
            this.txtOldSellDate = new UFIDA.Retail.Components.ExTextBox();
            this.ucKeyBoardQ1 = new UCKeyBoardQ();
            this.SuspendLayout();
            // 
            // txtMemo
            // 
            this.txtMemo.AllowChars = "";
            this.txtMemo.AllowSpace = false;
            this.txtMemo.AutoCaptionWidth = true;
            this.txtMemo.AutoTitleWidth = "True";
            this.txtMemo.BackText = null;
            this.txtMemo.Caption = "备注:";
            this.txtMemo.ColSpan = 1;
            this.txtMemo.DenyChars = "";
            this.txtMemo.EnableControl = "True";
            this.txtMemo.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtMemo.Location = new System.Drawing.Point(16, 149);
            this.txtMemo.Name = "txtMemo";
            this.txtMemo.PasswordChar = "\0";
            this.txtMemo.QueryValue = "";
            this.txtMemo.Size = new System.Drawing.Size(266, 21);
            this.txtMemo.TabIndex = 6;
            this.txtMemo.TextDataType = "text";
            this.txtMemo.TextImeMode = "NoControl";
            this.txtMemo.TextMaxLen = "50";
            this.txtMemo.ToolTips = "备    注:";
            this.txtMemo.Validation = false;
            this.txtMemo.Visible = false;
            // 
            // txtQuantity
            // 
            this.txtQuantity.AllowNull = false;
            this.txtQuantity.AutoCaptionWidth = true;
            this.txtQuantity.Caption = "数量:";
            this.txtQuantity.ColSpan = 1;
            this.txtQuantity.ControlValue = "0.00";
            this.txtQuantity.EnableControl = "True";
            this.txtQuantity.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtQuantity.Format = "0.00";
            this.txtQuantity.Location = new System.Drawing.Point(16, 84);
            this.txtQuantity.MaxValue = 2147483647;
            this.txtQuantity.MinValue = -2147483648;
            this.txtQuantity.Name = "txtQuantity";
            this.txtQuantity.QueryValue = "0.00";
            this.txtQuantity.Size = new System.Drawing.Size(266, 21);
            this.txtQuantity.TabIndex = 3;
            this.txtQuantity.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtQuantity.TextMaxLen = "15";
            this.txtQuantity.ToolTips = "数    量:";
            this.txtQuantity.Validated += new System.EventHandler(this.txtQuantity_Validated);
            this.txtQuantity.Enter += new System.EventHandler(this.InsertControl_Enter);
            // 
            // txtPrice
            // 
            this.txtPrice.AllowNull = false;
            this.txtPrice.AutoCaptionWidth = true;
            this.txtPrice.Caption = "实销价:";
            this.txtPrice.ColSpan = 1;
            this.txtPrice.ControlValue = "0.00";
            this.txtPrice.EnableControl = "True";
            this.txtPrice.Format = "0.00";
            this.txtPrice.Location = new System.Drawing.Point(16, 48);
            this.txtPrice.MaxValue = 2147483647;
            this.txtPrice.MinValue = -2147483648;
            this.txtPrice.Name = "txtPrice";
            this.txtPrice.QueryValue = "0.00";
            this.txtPrice.Size = new System.Drawing.Size(266, 21);
            this.txtPrice.TabIndex = 2;
            this.txtPrice.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtPrice.TextMaxLen = "15";
            this.txtPrice.ToolTips = "实销价";
            this.txtPrice.Validated += new System.EventHandler(this.txtPrice_Validated);
            this.txtPrice.Enter += new System.EventHandler(this.InsertControl_Enter);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnCancel.Location = new System.Drawing.Point(276, 204);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(80, 28);
            this.btnCancel.TabIndex = 8;
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnOK.Location = new System.Drawing.Point(153, 204);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 28);
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "确认(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(0, 193);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(500, 2);
            this.lblLine.TabIndex = 17;
            // 
            // cboBackType
            // 
            this.cboBackType.AutoCaptionWidth = true;
            this.cboBackType.Caption = "退货原因:";
            this.cboBackType.ColSpan = 1;
            this.cboBackType.ControlValue = "";
            this.cboBackType.ControlValueName = "";
            this.cboBackType.EnableControl = "True";
            this.cboBackType.ExpandOnFocus = false;
            this.cboBackType.InincludedSQL = "";
            this.cboBackType.Isclear = "1";
            this.cboBackType.Location = new System.Drawing.Point(16, 116);
            this.cboBackType.Mustinput = "";
            this.cboBackType.MyText = "";
            this.cboBackType.Name = "cboBackType";
            this.cboBackType.QueryValue = "-1";
            this.cboBackType.SelectedIndex = -1;
            this.cboBackType.Size = new System.Drawing.Size(266, 21);
            this.cboBackType.TabIndex = 4;
            this.cboBackType.TextMaxLen = "";
            this.cboBackType.ToolTips = "退货原因";
            this.cboBackType.UnselectedText = "全部";
            // 
            // txtQuotePrice
            // 
            this.txtQuotePrice.AllowNull = false;
            this.txtQuotePrice.AutoCaptionWidth = true;
            this.txtQuotePrice.Caption = "零售价:";
            this.txtQuotePrice.ColSpan = 1;
            this.txtQuotePrice.ControlValue = "0.00";
            this.txtQuotePrice.EnableControl = "True";
            this.txtQuotePrice.Format = "0.00";
            this.txtQuotePrice.Location = new System.Drawing.Point(16, 12);
            this.txtQuotePrice.MaxValue = 2147483647;
            this.txtQuotePrice.MinValue = -2147483648;
            this.txtQuotePrice.Name = "txtQuotePrice";
            this.txtQuotePrice.QueryValue = "0.00";
            this.txtQuotePrice.Size = new System.Drawing.Size(266, 21);
            this.txtQuotePrice.TabIndex = 1;
            this.txtQuotePrice.TextColor = System.Drawing.SystemColors.WindowText;
            this.txtQuotePrice.TextMaxLen = "15";
            this.txtQuotePrice.ToolTips = "实销价";
            this.txtQuotePrice.Leave += new System.EventHandler(this.txtQuotePrice_Leave);
            this.txtQuotePrice.Enter += new System.EventHandler(this.InsertControl_Enter);
            // 
            // txtOldSellDate
            // 
            this.txtOldSellDate.AllowChars = "";
            this.txtOldSellDate.AllowSpace = false;
            this.txtOldSellDate.AutoCaptionWidth = true;
            this.txtOldSellDate.AutoTitleWidth = "True";
            this.txtOldSellDate.BackText = null;
            this.txtOldSellDate.Caption = "原销售日期:";
            this.txtOldSellDate.ColSpan = 1;
            this.txtOldSellDate.DenyChars = "";
            this.txtOldSellDate.EnableControl = "True";
            this.txtOldSellDate.ForeColor = System.Drawing.SystemColors.ControlText;
            this.txtOldSellDate.Location = new System.Drawing.Point(16, 149);
            this.txtOldSellDate.Name = "txtOldSellDate";
            this.txtOldSellDate.PasswordChar = "\0";
            this.txtOldSellDate.QueryValue = "";
            this.txtOldSellDate.Size = new System.Drawing.Size(266, 21);
            this.txtOldSellDate.TabIndex = 5;
            this.txtOldSellDate.TextDataType = "Date";
            this.txtOldSellDate.TextImeMode = "NoControl";
            this.txtOldSellDate.TextMaxLen = "50";
            this.txtOldSellDate.ToolTips = "原销售日期:";
            this.txtOldSellDate.Validation = false;
            this.txtOldSellDate.Leave += new System.EventHandler(this.txtOldSellDate_Leave);
            this.txtOldSellDate.Enter += new System.EventHandler(this.InsertControl_Enter);
            // 
            // ucKeyBoardQ1
            // 
            this.ucKeyBoardQ1.Location = new System.Drawing.Point(297, 8);
            this.ucKeyBoardQ1.Name = "ucKeyBoardQ1";
            this.ucKeyBoardQ1.Size = new System.Drawing.Size(168, 181);
            this.ucKeyBoardQ1.TabIndex = 18;
            // 
            // FormReimbursement
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 14);
            this.ClientSize = new System.Drawing.Size(476, 244);
            this.ControlBox = false;
            this.Controls.Add(this.ucKeyBoardQ1);
            this.Controls.Add(this.txtOldSellDate);
            this.Controls.Add(this.txtQuotePrice);
            this.Controls.Add(this.cboBackType);
            this.Controls.Add(this.txtMemo);
            this.Controls.Add(this.txtPrice);
            this.Controls.Add(this.txtQuantity);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.lblLine);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormReimbursement";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "退货信息录入";
            this.Load += new System.EventHandler(this.frmReimbursement_Load);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmReimbursement_KeyDown);
            this.ResumeLayout(false);

        }
        // 对退换货原因列表进行初始化： 读取数据库中保存的退换货原因
        private void InitForm()
        {
            // The reason list is filled from the BackNotes table, with each note's text as the
            // display value and its ID as the value, sorted by the text; the empty unselected text
            // replaces the designer's.
            cboBackType.UnselectedText = "";
            string strXML = "<InitParams Type=\'SQL\' Value=\'select fchrBackNotes as Display,fchrBackID as [Value] from BackNotes Order by fchrBackNotes\'/>";
            System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc.LoadXml(strXML);
            cboBackType.InitControl(xmlDoc.DocumentElement);
        }
        // 进行数据检查后，保存相关信息
        private void btnOK_Click(object sender, System.EventArgs e)
        {

            // Values are read from the boxes again here rather than taken from the fields, because
            // the Leave and Validated handlers may not have run for the last field edited.
            m_ItemPrice = Tools.GetDblColumnValue(txtPrice.ControlValue);
            m_ItemQuotePrice = Tools.GetDblColumnValue(txtQuotePrice.ControlValue);
            // A bad or future date stops the save; SetOldSellDate has already selected the text so
            // the user can correct it.
            if (!this.SetOldSellDate())
            {
                return;
            }
            // Parses the date SetOldSellDate just wrote back and reformats it, leaving the field
            // empty if parsing fails.
            if (!txtOldSellDate.ControlValue.Equals(""))
            {
                DateTime oldSellDate = DateTime.Now;
                if (DateTime.TryParse(txtOldSellDate.ControlValue, out oldSellDate))
                {
                    m_OldSellDate = oldSellDate.ToString(SysPara.FormatDate());
                }
                else
                {
                    m_OldSellDate = "";
                }
            }

            // The retail price must lie in (0, 10000000]; for example 0 or 10000001 moves focus
            // back to the box without a message and the dialog stays open.
            if (m_ItemQuotePrice > 10000000)  ///ngFlags.intMaxAmount的值是10000000,唉，这里硬编码了
            {
                this.txtQuotePrice.Focus();
                this.txtQuotePrice.Select();
                return;
            }

            if (m_ItemQuotePrice <= 0)  ///实际值如何就输入多少
            {
                this.txtQuotePrice.Focus();
                this.txtQuotePrice.Select();
                return;
            }

            // The actual price may be zero but not negative, with the same upper bound.
            if (m_ItemPrice > 10000000)  ///ngFlags.intMaxAmount的值是10000000,唉，这里硬编码了
            {
                this.txtPrice.Focus();
                this.txtPrice.Select();
                return;
            }

            if (m_ItemPrice < 0)  ///实际值如何就输入多少
            {
                this.txtPrice.Focus();
                this.txtPrice.Select();
                return;
            }

            m_ItemQuantity = Tools.GetDblColumnValue(txtQuantity.ControlValue);

            // The quantity must be nonzero and at most 10000000; negative values such as -3 pass,
            // which matches the sign the quantity handlers enforce.
            if (m_ItemQuantity > 10000000)  ///ngFlags.intMaxAmount的值是10000000,唉，这里硬编码了
            {
                this.txtQuantity.Focus();
                this.txtQuantity.Select();
                return;
            }
            else if (m_ItemQuantity == 0)  ///实际值如何就输入多少
            {
                this.txtQuantity.Focus();
                this.txtQuantity.Select();
                return;
            }

            m_ItemMemo = txtMemo.ControlValue;
            m_ItemBackNoteID = cboBackType.ControlValue;

            // Set only after every check has passed, so any early return above leaves blnOK false.
            this.m_blnOK = true;

            // The result element carries six attributes, with the quantity formatted by the
            // quantity format and both prices by the money format; the caller reads this string
            // from Tag after the dialog closes.
            StringBuilder param = new StringBuilder();
            param.Append("<Data  ");
            param.Append(" ItemQuantity ='" + this.ItemQuantity.ToString(SysPara.FormatQuantity()) + "' ");
            param.Append(" ItemPrice ='" + this.ItemPrice.ToString(SysPara.FormatMoney()) + "' ");
            param.Append(" ItemQuotePrice ='" + this.ItemQuotePrice.ToString(SysPara.FormatMoney()) + "' ");
            param.Append(" ItemMemo ='" + this.ItemMemo.ToString() + "' ");
            param.Append(" OldSellDate ='" + this.OldSellDate + "' ");
            param.Append(" ItemBackNoteID ='" + this.ItemBackNoteID.ToString() + "'> ");
            param.Append(" </Data>");

            this.Tag = param.ToString();
            this.Close();
            return;
        }
        // 取消操作时， m_blnOK设置为false
        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Clearing the flag matters because Close alone does not reset a blnOK value that was
            // set before the form was shown.
            m_blnOK = false;
            this.Close();
        }

        // 保证输入数量为负数
        private void txtQuantity_Leave(object sender, System.EventArgs e)
        {
            // Forces the quantity to zero or below and redisplays it, for example 3 becomes -3.00
            // under a two-decimal format.
            m_ItemQuantity = Tools.GetDblColumnValue(txtQuantity.ControlValue);
            // 调整数量为负数
            if (m_ItemQuantity > 0)
                m_ItemQuantity = 0 - m_ItemQuantity;
            // 显示界面
            txtQuantity.ControlValue = m_ItemQuantity.ToString(SysPara.FormatQuantity());
        }

        // OldSellDate
        private void txtOldSellDate_Leave(object sender, System.EventArgs e)
        {
            this.SetOldSellDate();
        }
        /// <summary>
        /// 设置销售日期
        /// </summary>
        private bool SetOldSellDate()
        {
            // An empty date is accepted and leaves m_OldSellDate as it was.
            string strCaption = txtOldSellDate.ControlValue.Trim();
            if (strCaption.Equals(""))//为空值检查
            {
                return true;
            }
            try
            {
                // Any parse failure lands in the catch, which returns false; a parsed date is
                // written back to both the field and the box before the future check, so a
                // rejected future date still shows in normalized form.
                DateTime value = Tools.GetDateTime(strCaption);

                m_OldSellDate = value.ToString(SysPara.FormatDate());
                this.txtOldSellDate.ControlValue = value.ToString(SysPara.FormatDate());
                // CompareTo returns 1 only when the entered date and time is later than now, which
                // rejects future dates.
                if (value.CompareTo(DateTime.Now).Equals(1))
                {
                    this.txtOldSellDate.TextBox.SelectAll();
                    return false;
                }
            }
            catch
            {
                this.txtOldSellDate.TextBox.SelectAll();
                return false;
            }
            return true;
        }

        // 对取消按钮快捷键检查- 当点击esc 时，该界面被关闭
        private void frmReimbursement_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // KeyPreview is true, so the form receives Escape even while a child text box has
            // focus.
            if (e.KeyValue == (int)Keys.Escape)
            {
                m_blnOK = false;
                this.Close();
            }
        }

        #region 窗体界面加载
        private void frmReimbursement_Load(object sender, System.EventArgs e)
        {
            //实务数量不为空
            if (this.Tag != null)
            {
                // The cast needs Tag to hold a string, and every attribute read below must exist
                // on the root element, or reading .Value on the missing attribute throws.
                string param = (string)this.Tag;
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.XmlResolver = null;
                xmlDoc.LoadXml(param);

                System.Xml.XmlNode node = xmlDoc.DocumentElement;
                this.ItemQuantity = Tools.GetDblColumnValue(node.Attributes["ItemQuantity"].Value);
                this.ItemPrice = Tools.GetDblColumnValue(node.Attributes["ItemPrice"].Value);
                this.ItemQuotePrice = Tools.GetDblColumnValue(node.Attributes["ItemQuotePrice"].Value);

                if (this.m_ReferPrice == 0)
                {
                    this.m_ReferPrice = this.ItemPrice;
                    this.m_ReferQuantity = this.ItemQuantity;
                }

                this.ItemMemo = node.Attributes["ItemMemo"].Value;
                this.ItemBackNoteID = node.Attributes["ItemBackNoteID"].Value;
                this.OldSellDate = node.Attributes["OldSellDate"].Value;
                // These reads replace any reference values assigned just above.
                this.m_ReferQuantity = Tools.GetDblColumnValue(node.Attributes["ItemReferQuantity"].Value);
                this.m_ReferPrice = Tools.GetDblColumnValue(node.Attributes["ItemReferPrice"].Value);
                this.isReferData = Tools.GetBoolColumnValue(node.Attributes["IsReferData"].Value);
            }
            // Clearing Tag means that after Cancel or Escape the caller finds an empty string
            // rather than the input XML.
            this.Tag = "";

            txtPrice.Format = SysPara.FormatPrice();
            txtQuantity.Format = SysPara.FormatQuantity();
            txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());
            if (!m_OldSellDate.Equals(""))
            {
                // The stored date is parsed and reformatted, so the box always shows the system
                // date format.
                txtOldSellDate.ControlValue = Tools.GetDateTime(m_OldSellDate).ToString(SysPara.FormatDate());
            }
            txtQuotePrice.ControlValue = m_ItemQuotePrice.ToString(SysPara.FormatPrice());
            txtQuantity.ControlValue = m_ItemQuantity.ToString(SysPara.FormatQuantity());

            // Memo and reason are only set when non-empty, so the combo box keeps no selection for
            // a blank reason ID.
            if (this.m_ItemMemo != "")
            {
                this.txtMemo.ControlValue = m_ItemMemo;
            }
            if (this.m_ItemBackNoteID != "")
            {
                this.cboBackType.SelectByValue(m_ItemBackNoteID);
            }
        }
        #endregion

        #region 重新定义输入框值加载函数
        // 退换货价格中，不能是负数，正负之间转换
        private void txtPrice_Leave(object objSender, System.EventArgs objArgs)
        {
            // Takes the absolute value, for example -12.5 becomes 12.5, then redisplays with the
            // price format.
            m_ItemPrice = Tools.GetDblColumnValue(txtPrice.ControlValue);
            if (m_ItemPrice < 0)
                m_ItemPrice = 0 - m_ItemPrice;
            txtPrice.ControlValue = m_ItemPrice.ToString(SysPara.FormatPrice());
        }
        // 退换货价格中，不能是负数，正负之间转换
        private void txtQuotePrice_Leave(object objSender, System.EventArgs objArgs)
        {
            // Runs when the retail price box loses focus, so txtPrice_Validated compares against
            // the updated value; -20 becomes 20.
            m_ItemQuotePrice = Tools.GetDblColumnValue(txtQuotePrice.ControlValue);
            if (m_ItemQuotePrice < 0)
                m_ItemQuotePrice = 0 - m_ItemQuotePrice;
            txtQuotePrice.ControlValue = m_ItemQuotePrice.ToString(SysPara.FormatPrice());
        }
        #endregion


        void TextBox_TextChanged(object sender, EventArgs e)
        {
            string text = txtQuantity.TextBox.Text;
            if (text.Equals(""))
            {
                return;
            }
            // Prefixes a minus sign to any non-empty text that lacks one, for example typing 5
            // gives -5. Setting Text raises this handler again, but the new text contains "-", so
            // it stops after one extra call; the caret is moved to the end so typing continues
            // after the digits.
            if (!text.Contains("-"))
            {
                txtQuantity.TextBox.Text = "-" + text;
                txtQuantity.TextBox.SelectionStart = txtQuantity.TextBox.Text.Length;
            }
        }

        private void InsertControl_Enter(object sender, EventArgs e)
        {
            this.InsertControl(sender);
        }

        /// <summary>
        /// 选择时插入键盘界面
        /// </summary>
        private void InsertControl(object sender)
        {
            //初始化修改的数量及价格
            double dtmOrgPrice = Tools.GetDblColumnValue(txtQuotePrice.TextBox.Text.Trim());
            // All three numeric boxes are reformatted whenever any field gains focus. Writing the
            // quantity text raises TextBox_TextChanged, which restores the minus sign if the
            // formatting dropped it.
            txtQuotePrice.TextBox.Text = dtmOrgPrice.ToString(SysPara.FormatPrice());

            double dtmrgPrice = Tools.GetDblColumnValue(txtPrice.TextBox.Text.Trim());
            txtPrice.TextBox.Text = dtmrgPrice.ToString(SysPara.FormatPrice());

            double dtmOrgQuantity = Tools.GetDblColumnValue(txtQuantity.TextBox.Text.Trim());
            txtQuantity.TextBox.Text = dtmOrgQuantity.ToString(SysPara.FormatQuantity());

            TextBox textBox = new TextBox();

            // Only an ExNumbericText or an ExTextBox sender retargets the keyboard; any other
            // sender leaves its previous target unchanged.
            ExNumbericText exNumText = sender as ExNumbericText;
            if (null != exNumText)
            {
                textBox = exNumText.TextBox;
                this.ucKeyBoardQ1.parentControl = textBox;
                exNumText.TextBox.SelectAll();
            }

            ExTextBox exText = sender as ExTextBox;
            if (null != exText)
            {
                textBox = exText.TextBox;
                this.ucKeyBoardQ1.parentControl = textBox;
                exText.TextBox.SelectAll();
            }
        }

        private void InsertControl_Mouse(object sender, MouseEventArgs e)
        {
            // Sends Ctrl+Shift+End on both mouse down and mouse up, extending the selection from
            // the caret to the end of the text.
            System.Windows.Forms.SendKeys.Send("^+{END}");
        }

        // 退换价格设置最终价格
        private void txtPrice_Validated(object sender, EventArgs e)
        {
            // Skipped while Cancel has focus, so a pending invalid value does not block leaving
            // through Cancel.
            if (!btnCancel.Focused)
            {
                this.m_ItemPrice = Tools.GetDblColumnValue(this.txtPrice.ControlValue);
                if (this.m_ItemPrice < 0)
                {
                    this.m_ItemPrice = 0 - this.m_ItemPrice;
                }

                // With reference data the price may not exceed the absolute referenced price;
                // otherwise it may not exceed the absolute retail price. For example, with a
                // retail price of 20, entering 25 shows the message and refocuses the box.
                if (isReferData && ((double)(this.m_ItemPrice) > Math.Abs(m_ReferPrice)))
                {
                    ItemData.MessageBox("退换货", "THH0016");
                    this.txtPrice.Focus();
                    this.txtPrice.TextBox.SelectAll();
                    return;
                }
                else if (!isReferData && ((double)(this.m_ItemPrice) > Math.Abs(this.ItemQuotePrice)))
                {
                    ItemData.MessageBox("退换货", "THH0019");
                    this.txtPrice.Focus();
                    this.txtPrice.TextBox.SelectAll();
                    return;
                }
                // Only a price that passes is reformatted; a rejected one is left as typed.
                this.txtPrice.ControlValue = this.m_ItemPrice.ToString(SysPara.FormatPrice());
            }
        }

        // 校验数量
        private void txtQuantity_Validated(object sender, EventArgs e)
        {
            if (!btnCancel.Focused)
            {
                this.m_ItemQuantity = Tools.GetDblColumnValue(this.txtQuantity.ControlValue);
                // Forces the quantity to zero or below before comparing.
                if (this.m_ItemQuantity > 0)
                {
                    this.m_ItemQuantity = 0 - this.m_ItemQuantity;
                }

                // The referenced quantity is compared as stored, without Math.Abs; for example,
                // with m_ReferQuantity -2, entering 3 becomes -3, which is below -2 and is
                // rejected.
                if (isReferData && (this.m_ItemQuantity < m_ReferQuantity))
                {
                    ItemData.MessageBox("退换货", "THH0015");
                    this.txtQuantity.Focus();
                    this.txtQuantity.TextBox.SelectAll();
                    return;
                }

                this.txtQuantity.ControlValue = this.m_ItemQuantity.ToString(SysPara.FormatQuantity());
            }
        }

        void ApplyUIText()
        {
            // Replaces the captions set in InitializeComponent with resource strings, so the
            // resources, not the designer text, decide what is shown.
            this.txtMemo.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_txtMemo_Caption;
            this.txtQuantity.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_txtQuantity_Caption;
            this.txtPrice.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_txtPrice_Caption;
            this.btnCancel.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_btnCancel_Text;
            this.btnOK.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_btnOK_Text;
            this.cboBackType.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_cboBackType_Caption;
            this.txtQuotePrice.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_txtQuotePrice_Caption;
            this.txtOldSellDate.Caption = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_txtOldSellDate_Caption;
            this.Text = UFIDA_SecondDevelop_Controls.RES_STR_CONTROL_FormReimbursement_Text;
        }       
    }
}
