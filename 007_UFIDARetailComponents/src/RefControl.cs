/*
 * Implements a WinForms lookup field made of a caption label, a borderless text box with a grey
 * placeholder label inside it, and select and clear buttons. Pressing Enter, double-clicking,
 * leaving the box with text in it, or clicking the select button all go through GetXMLEx. GetXMLEx
 * gets a configured frmSelect from OpenSelectForm and copies the chosen RefID, RefNo, RefName,
 * result XML, exclude flag and selected rows back into the control. It then raises AutoFillControl
 * and FillControl. Any user edit of the text clears RefID in txt_TextChanged, unless
 * ignoreTextChange is set, and the RefName setter sets that flag around its own write. InitControl
 * applies an XML config node and may then preload values through an SQL query in InitControlValue.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// ControlValue exposes RefID, or the raw text when UseTextValue is set. QueryValue packs the
    /// ID, name and number into one string for the query interfaces.
    /// </summary>
    public class RefControl : UserControl, IFocusable, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IQueryControl, IResizableControl, IExpandControl
    {
        /// <summary>
        /// Raised at the start of OpenSelectForm. A subscriber that sets Cancel on the arguments
        /// stops the form from being built, and GetXMLEx then returns false.
        /// </summary>
        public event CustomEventHandler SelectFormOpenning;
        public event CustomEventHandler SelectFormClosed;
        public event FormClosingEventHandler SelectFormClosing;
        /// <summary>
        /// Raised only from the ControlValue setter through FireValueControlChanged, not when the
        /// user picks a row in the select form.
        /// </summary>
        public event CustomEventHandler ControlValueChanged;
        /// <summary>
        /// Raised after a successful selection and by InitControlValue, always after
        /// AutoFillControl and with the same argument object, whose Xml holds the result or
        /// template XML.
        /// </summary>
        public event CustomEventHandler FillControl;
        public event CustomEventHandler AutoFillControl;
        public event CustomEventHandler DataGridDoubleClicked;
        public event CustomEventHandler TextLeave;
        public event CustomEventHandler RefIDChange;
        /// <summary>
        /// Raised only by the clear button, after the ID, name, number and selected rows have been
        /// emptied.
        /// </summary>
        public event CustomEventHandler ContentClear;
        /// <summary>
        /// 输入查询参照没有数据：有订阅时不弹出空的选择窗体，由订阅者处理
        /// </summary>
        public event CustomEventHandler RecordNoData;

        #region Event
        /// <summary>
        /// When true, txt_TextChanged still toggles the placeholder and reformats the text, but it
        /// neither marks the form changed nor drops RefID and the selected rows.
        /// </summary>
        public bool IgnoreTextChange
        {
            get
            {
                return this.ignoreTextChange;
            }
            set
            {
                this.ignoreTextChange = value;
            }
        }

        public System.Windows.Forms.Button SelectButton
        {
            get
            {
                return this.btnSelect;
            }
        }

        /// <summary>
        /// When false, leaving the box with typed text no longer opens the lookup, so the text
        /// stays without an ID.
        /// </summary>
        public bool FillControlOnTextLeave
        {
            get
            {
                return _fillControlOnTextLeave;
            }
            set
            {
                _fillControlOnTextLeave = value;
            }
        }

        bool _fillControlOnTextLeave = true;
        /// <summary>
        /// txt_KeyDown forwards every key except Return and the blocked keys here, so KeyDown
        /// subscribers of the user control see keys typed in the inner text box.
        /// </summary>
        protected override void OnKeyDown(System.Windows.Forms.KeyEventArgs e)
        {
            base.OnKeyDown(e);
        }

        #endregion


        #region RefControl

        public RefControl()
            : base()
        {
            // InitializeComponent must run first because every line after it touches the child
            // controls. ApplyUIText then replaces the designer caption with the resource text.
            this.InitializeComponent();
            ApplyUIText();
            CustomApplyUIText();
            this.ignoreTextChange = false;
            // Subscribed after InitializeComponent, so setting ReadOnly through EnableControl
            // recolours the box from then on.
            this.txt.ReadOnlyChanged += new EventHandler(txt_ReadOnlyChanged);
            // AutoSize is turned off so the height can be forced to the shared detail-row height;
            // otherwise the text box would size itself to its font.
            this.txt.AutoSize = false;
            this.txt.Height = ApplicationConstraints.DetailSubControlHeight;
        }

        /// <summary>
        /// A read-only box takes the control's background colour so that it looks like a label. An
        /// editable box gets the standard window colour.
        /// </summary>
        void txt_ReadOnlyChanged(object sender, EventArgs e)
        {
            if (this.txt.ReadOnly)
            {
                this.txt.BackColor = this.BackColor;
            }
            else
            {
                this.txt.BackColor = System.Drawing.SystemColors.Window;
            }
            this.txt.Invalidate();
        }

        /// <summary>
        /// Focus given to the user control is passed on to the inner text box, so keyboard input
        /// lands there.
        /// </summary>
        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            this.txt.Focus();
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        #region Instance Members
        private System.Windows.Forms.Button btnSelect;
        private System.Windows.Forms.Label lblCaption;
        protected System.Windows.Forms.Label lblBackCap;
        private System.Windows.Forms.TextBox txt;
        private System.ComponentModel.IContainer components;
        private bool ignoreTextChange;
        private System.Windows.Forms.ToolTip toolTip1;
        /// <summary>
        /// GetValue child of the config node. GetConditionExpress reads its Condition and
        /// ParserCondition children to build the select form's filters.
        /// </summary>
        private XmlElement m_oGetValueElement;
        protected System.Windows.Forms.Button btnClear;
        /// <summary>
        /// Last form built by OpenSelectForm. It is also exposed through SelectForm.
        /// </summary>
        private frmSelect selectForm;
        /// <summary>
        /// True only while txt_Leave runs a lookup. OpenSelectForm copies it into the form's
        /// TextLeaving.
        /// </summary>
        private bool textLeaving;
        /// <summary>
        /// txt_Leave skips the lookup while this is true. It is set around the lookup that Enter
        /// starts.
        /// </summary>
        private bool isKeyDown;
        private string _formatType;
        private string _format;
        /// <summary>
        /// OpenSelectForm passes MultiSelect = true to the form only when this equals 1; any other
        /// value means single selection.
        /// </summary>
        private int intMultiSelect;
        private bool customDataGridDoubleClick;
        private bool _useTextValue;
        private bool _focusOnFilter;
        private string sPageNumber;
        private bool _bAutoCaptionWidth;
        private bool _selectedPanelVisible;
        private bool _allowExclude;
        private bool _isExclude;
        private string customSQL;
        private DataSet dsSelected;
        private bool _allowNull;
        private bool _isGetNameByID;
        private bool _isShowType;
        private string strInitControlValueSQL;
        private bool _AlwaysShowSelForm;
        private string strWhereCondition;
        private string _strTypeTemplateID = "";
        /// <summary>
        /// Compared case-insensitively with "true" in txt_Leave. Any other text keeps unmatched
        /// input when focus leaves.
        /// </summary>
        private string _ClearTextWhenLeave = "true";
        private string strResultXML = "";
        /// <summary>
        /// Filter passed to the select form. OpenSelectForm recomputes it only while it is empty,
        /// so a value set once is reused until Reset, TempalteID or a caller clears it.
        /// </summary>
        private string m_parentCondition = string.Empty;
        /// <summary>
        /// Cached the same way as m_parentCondition, but a TempalteID change does not reset it.
        /// </summary>
        private string m_parserparentCondition = string.Empty;
        private bool autoTrim = true;

        #endregion

        #region description
        private string sMustInput = "";
        private string strOperator = ""; //查询参照时候，存储运算符
        private string strLMark = "";//查询参照时候，存储括号的左括号
        private string strRMark = "";//查询参照时候，存储括号的右括号
        private bool _showIcon = true; //是否显示按钮图标
        private bool m_showLine = true; //是否显示下划线,false-不显示，true-显示
        /// <summary>
        /// Only stored and returned through Isclear.
        /// </summary>
        private string sIsClear = "1";
        private string m_sRefID = "";
        private string m_sRefNo = "";
        private string m_sRefName = "";
        private string m_sTempalteID = "";
        private bool _allowTabKey = true;
        private string strInincludedSQL = "";
        /// <summary>
        /// Upper bound that TextMaxLen applies to the text box's MaxLength.
        /// </summary>
        private int _iMaxLen = 256;
        private int _selectFormWidth = 640;
        private int _selectFormHeight = 480;
        private int _selectedPanelHeight = 100;
        /// <summary>
        /// Passed unchanged to the select form; the default puts no limit on the number of selected
        /// rows.
        /// </summary>
        private int maxSelectCount = int.MaxValue;

        #endregion
        #region private method

        /// <summary>
        /// Designer layout. lblBackCap is not added to Controls here; the BackText setter later
        /// places it inside the text box. Its click, focus and double-click events are routed to
        /// the text box handlers so the placeholder acts like part of the box.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.lblBackCap = new System.Windows.Forms.Label();
            this.txt = new System.Windows.Forms.TextBox();
            this.btnSelect = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.btnClear = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 5);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 18);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "标题";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblBackCap
            // 
            this.lblBackCap.BackColor = System.Drawing.Color.Transparent;
            this.lblBackCap.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.lblBackCap.ForeColor = System.Drawing.Color.Gray;
            this.lblBackCap.Location = new System.Drawing.Point(0, 0);
            this.lblBackCap.Name = "lblBackCap";
            this.lblBackCap.Size = new System.Drawing.Size(100, 23);
            this.lblBackCap.TabIndex = 0;
            this.lblBackCap.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.lblBackCap.DoubleClick += new System.EventHandler(this.txt_DoubleClick);
            this.lblBackCap.Click += new System.EventHandler(this.lblBackCap_GotFocus);
            this.lblBackCap.GotFocus += new System.EventHandler(this.lblBackCap_GotFocus);
            // 
            // txt
            // 
            this.txt.BackColor = System.Drawing.SystemColors.Window;
            this.txt.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txt.Location = new System.Drawing.Point(66, 4);
            this.txt.Name = "txt";
            this.txt.Size = new System.Drawing.Size(152, 14);
            this.txt.TabIndex = 1;
            this.txt.DoubleClick += new System.EventHandler(this.txt_DoubleClick);
            this.txt.TextChanged += new System.EventHandler(this.txt_TextChanged);
            this.txt.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txt_KeyDown);
            this.txt.Leave += new System.EventHandler(this.txt_Leave);
            this.txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txt_KeyPress);
            this.txt.Enter += new System.EventHandler(this.txt_Enter);
            // 
            // btnSelect
            // 
            this.btnSelect.FlatAppearance.BorderSize = 0;
            this.btnSelect.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSelect.Font = new System.Drawing.Font("Arial", 8.25F,
                                                          System.Drawing.FontStyle.Regular,
                                                          System.Drawing.GraphicsUnit.Point,
                                                          ((byte)(0)));
            this.btnSelect.ForeColor = System.Drawing.SystemColors.Control;
            this.btnSelect.Image = ((System.Drawing.Image)(UFIDA.Retail.Components.Properties.Resources.btnSelect));
            this.btnSelect.Location = new System.Drawing.Point(224, 0);
            this.btnSelect.Name = "btnSelect";
            this.btnSelect.Size = new System.Drawing.Size(21, 18);
            this.btnSelect.TabIndex = 2;
            this.btnSelect.TabStop = false;
            this.btnSelect.Click += new System.EventHandler(this.btnSelect_Click);
            // 
            // btnClear
            // 
            this.btnClear.FlatAppearance.BorderSize = 0;
            this.btnClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnClear.Font = new System.Drawing.Font("Arial", 8.25F,
                                                         System.Drawing.FontStyle.Regular,
                                                         System.Drawing.GraphicsUnit.Point,
                                                         ((byte)(0)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.Control;
            this.btnClear.Image = ((System.Drawing.Image)(UFIDA.Retail.Components.Properties.Resources.btnClear));
            this.btnClear.Location = new System.Drawing.Point(251, 2);
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(21, 18);
            this.btnClear.TabIndex = 3;
            this.btnClear.TabStop = false;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // RefControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.txt);
            this.Controls.Add(this.btnSelect);
            this.Controls.Add(this.lblCaption);
            this.Name = "RefControl";
            this.Size = new System.Drawing.Size(292, 23);
            this.Resize += new System.EventHandler(this.RefControl_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private void CustomApplyUIText()
        {
        }

        /// <summary>
        /// Replaces the designer caption with the localized resource string; the constructor calls
        /// it right after InitializeComponent.
        /// </summary>
        private void ApplyUIText()
        {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_RefControl_lblCaption_Text;
        }

        /// <summary>
        /// Runs on every TextChanged and rewrites the box according to FormatType: "datetime" and
        /// "date" use the system date formats, and "decimal" uses Tools.GetFormatText(Format). A
        /// null FormatType or any other value leaves the text alone. Any conversion failure is
        /// swallowed and the typed text stays.
        /// </summary>
        private void FormatText()
        {
            if (FormatType == null)
            {
                return;
            }
            // ToLower makes the FormatType match case-insensitive, so "Date" and "DATE" both
            // select the date branch.
            switch (FormatType.ToLower())
            {
                case "datetime":
                    try
                    {
                        DateTime jdtm = Convert.ToDateTime(this.txt.Text);
                        this.txt.Text = jdtm.ToString(Retail.Common.SysPara.FormatDateTime());
                    }
                    catch { }
                    break;
                case "date":
                    try
                    {
                        DateTime jdtm = Convert.ToDateTime(this.txt.Text);
                        this.txt.Text = jdtm.ToString(Retail.Common.SysPara.FormatDate());
                    }
                    catch { }
                    break;
                case "decimal":
                    try
                    {
                        // Only the first separator found is used, checked in the order comma,
                        // plus, minus, so "1,2+3" splits only on the comma. Its piece "2+3" then
                        // fails to convert and the whole text is left as typed.
                        string splitText = "";
                        if (this.txt.Text.IndexOf(",") != -1)
                        {
                            splitText = ",";
                        }
                        else if (this.txt.Text.IndexOf("+") != -1)
                        {
                            splitText = "+";
                        }
                        else if (this.txt.Text.IndexOf("-") != -1)
                        {
                            splitText = "-";
                        }
                        string newtext = "";
                        // Each piece is formatted alone and joined back with the same separator,
                        // so "1,2" becomes "1.00,2.00" under a two-decimal format. A leading
                        // minus, as in "-5", splits into an empty piece, whose conversion throws,
                        // so the text stays unchanged.
                        if (splitText != "")
                        {
                            string[] strs = this.txt.Text.Split(new string[] { splitText }, StringSplitOptions.None);

                            foreach (string item in strs)
                            {
                                if (newtext == "")
                                {
                                    newtext = Convert.ToDecimal(item).ToString(Retail.Common.Tools.GetFormatText(this.Format));
                                }
                                else
                                {
                                    newtext += splitText + Convert.ToDecimal(item).ToString(Retail.Common.Tools.GetFormatText(this.Format));
                                }
                            }
                        }
                        else
                        {
                            newtext = Convert.ToDecimal(this.txt.Text).ToString(Retail.Common.Tools.GetFormatText(this.Format));
                        }
                        this.txt.Text = newtext;

                    }
                    catch { }
                    break;
                default:
                    break;
            }
        }

        private void txt_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // These key codes return before the Enter handling and before OnKeyDown.
            switch (e.KeyValue)
            {
                case (int)Keys.D7:
                case (int)Keys.Oemcomma:
                case (int)Keys.OemPeriod:
                case (int)Keys.OemQuotes:
                    e.Handled = true;
                    return;
            }
            // Return acts like Tab when an ID is already chosen, with Shift giving Shift+Tab and
            // only when AllowTabKey is set. Without an ID it runs the lookup on the typed text.
            if (e.KeyCode == Keys.Return)
            {
                if (m_sRefID != null && m_sRefID != "")
                {
                    if (this.AllowTabKey)
                    {
                        System.Windows.Forms.SendKeys.Flush();
                        if (this.FindForm() != null)
                        {
                            this.FindForm().Activate();
                        }
                        System.Windows.Forms.SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                    }
                }
                else
                {
                    // A read-only box never opens the lookup from Enter.
                    if (txt.ReadOnly) return;
                    isKeyDown = true;
                    // Passing 0 means the form need not be shown, and RecordNoData may close it
                    // when nothing matches.
                    bool selected = GetXMLEx(0, e);
                    isKeyDown = false;
                    if (selected)
                    {
                        if (this.AllowTabKey)
                        {
                            isKeyDown = true;
                            // The Tab goes to the text box as a typed Tab would (Shift held makes it Shift+Tab): SendKeys
                            // types into the active window, which Mono finds only through a window manager or the X input focus.
                            this.BeginInvoke(new MethodInvoker(delegate
                            {
                                Message tab = Message.Create(this.txt.Handle, 0x0100, (IntPtr)Keys.Tab, IntPtr.Zero); // WM_KEYDOWN
                                this.txt.PreProcessMessage(ref tab);
                            }));
                            isKeyDown = false;
                        }
                        else
                        {
                            // Without AllowTabKey, focus returns to the text box after a selection
                            // instead of moving on.
                            this.txt.Focus();
                        }
                    }
                }
            }
            else
            {
                // Every other key is passed to the control's own KeyDown handlers.
                OnKeyDown(e);
            }
        }


        /// <summary>
        /// RefName's setter writes the text with ignoreTextChange set, so emptying it here neither
        /// raises the TextChanged logic nor marks the form changed.
        /// </summary>
        public void Clear()
        {
            this.RefID = string.Empty;
            this.RefNo = string.Empty;
            this.RefName = string.Empty;
        }

        /// <summary>
        /// Also clears the placeholder and the cached ParentCondition, so the next OpenSelectForm
        /// rebuilds the condition from the GetValue element.
        /// </summary>
        public void Reset()
        {
            this.Clear();
            this.BackText = string.Empty;
            this.ParentCondition = string.Empty;
        }

        public void SelectAll()
        {
            this.txt.SelectAll();
        }

        /// <summary>
        /// The caption turns dark blue when the box is editable. EnableControl returns
        /// bool.ToString, so the exact "True" comparison matches it.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (this.EnableControl == "True")
            {
                lblCaption.ForeColor = System.Drawing.Color.DarkBlue;
            }
            else
            {
                lblCaption.ForeColor = System.Drawing.Color.Black;
            }
            // Draws the underline one pixel below the text box, from the box's left edge to the
            // right edge of the control.
            if (ShowLine)
            {
                e.Graphics.DrawLine(new System.Drawing.Pen(System.Drawing.SystemColors.ControlText),
                    this.txt.Location.X,
                    this.txt.Height + 1,
                    this.Width,
                    this.txt.Height + 1);
            }

            // Only the placeholder turns red for fields that do not allow null; typed text keeps
            // its colour.
            if (!this.AllowNull)
            {
                lblBackCap.ForeColor = System.Drawing.Color.Red;
            }

            // Exclude mode takes priority over focus. A focused box gets the window colour and an
            // unfocused one blends into the control.
            if (this.IsExclude)
            {
                this.txt.BackColor = System.Drawing.Color.Yellow;
            }
            else if (this.txt.Focused)
            {
                this.txt.BackColor = System.Drawing.SystemColors.Window;
            }
            else
            {
                this.txt.BackColor = this.BackColor;
            }
        }

        /// <summary>
        /// Double-clicking the box or the placeholder opens the lookup only when the box is
        /// editable and no ID is chosen yet. After a selection, Tab moves focus on if AllowTabKey
        /// is set.
        /// </summary>
        private void txt_DoubleClick(object sender, EventArgs e)
        {
            if (this.txt.ReadOnly) return;
            if (m_sRefID == null || m_sRefID == "")
            {
                //双击出参照框内容
                if (GetXMLEx(0, e))
                {
                    if (this.AllowTabKey)
                    {
                        System.Windows.Forms.SendKeys.Flush();
                        if (this.FindForm() != null)
                        {
                            this.FindForm().Activate();
                        }
                        System.Windows.Forms.SendKeys.Send("{Tab}");
                    }
                }
            }
        }

        /// <summary>
        /// Always recolours the box and raises TextLeave. A lookup runs only when the text is not
        /// blank, FillControlOnTextLeave is on, no Enter lookup is running, no ID is chosen and the
        /// box is editable.
        /// </summary>
        private void txt_Leave(object sender, System.EventArgs e)
        {
            if (this.IsExclude)
            {
                this.txt.BackColor = System.Drawing.Color.Yellow;
            }
            else
            {
                this.txt.BackColor = this.BackColor;
            }

            // This resets the IME mode of the user control; txt_Enter sets the IME mode of the
            // inner box.
            this.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            if (this.TextBox.Text.Trim() != string.Empty && FillControlOnTextLeave && !isKeyDown)
            {
                if (m_sRefID == null || m_sRefID == "")
                {
                    //添加判断条件，输入的不为space且存在值
                    if (txt.Text.Trim().Length > 0 && this.EnableControl.Trim().ToUpper() == "TRUE")
                    {
                        textLeaving = true;
                        bool jblmustInput = GetXMLEx(0, e);
                        textLeaving = false;
                        // When the lookup selects nothing and ClearTextWhenLeave is "true" in any
                        // case, the unmatched text is removed so no text without an ID remains.
                        if (!jblmustInput && this.ClearTextWhenLeave.ToLower() == bool.TrueString.ToLower())
                        {
                            ClearText();
                        }
                    }
                }
            }
            if (this.TextLeave != null)
            {
                this.TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", sender));
            }
        }
        /// <summary>
        /// Because ignoreTextChange is false during the write, txt_TextChanged clears RefName,
        /// RefNo, RefID and the selected rows, and it marks the form changed.
        /// </summary>
        private void ClearText()
        {
            this.ignoreTextChange = false;
            this.txt.Text = "";
            this.ignoreTextChange = false;
        }

        private void txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            // These five characters are swallowed as they are typed.
            if (e.KeyChar == '&' || e.KeyChar == '<' || e.KeyChar == '>' || e.KeyChar == '"' || e.KeyChar == '\'')
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Returns the filter built from the GetValue child named strConditionName, or "" when
        /// there is no GetValue element, no children, no such child or an error. On error ErrDesc
        /// holds the message, which OpenSelectForm shows before aborting.
        /// </summary>
        private string GetConditionExpress(string strConditionName, ref string ErrDesc)
        {
            if (this.m_oGetValueElement == null)
            {
                return "";
            }
            if (this.m_oGetValueElement.ChildNodes.Count < 1)
            {
                return "";
            }
            XmlElement oConditionElement = this.m_oGetValueElement.SelectSingleNode(strConditionName) as XmlElement;   //得到条件设置
            string strRetValue = "";   //返回值
            if (oConditionElement != null)
            {
                string strName = oConditionElement.GetAttribute("Name");
                string strProperty = oConditionElement.GetAttribute("Property");
                string strExpress = oConditionElement.GetAttribute("Express");
                string strJudgeDesc = oConditionElement.GetAttribute("判断语句");
                string sJudge = oConditionElement.GetAttribute("判断");
                string strJudgeExpress = Tools.GetStringAttribute(oConditionElement, "判断表达式");

                string strCondition = this.GetSingleExpress(strName, strProperty, strExpress, strJudgeDesc, strJudgeExpress, sJudge, ref ErrDesc);
                if (ErrDesc != "")
                {
                    return "";
                }
                if (strCondition != "")
                {
                    // The condition is prefixed with " And ", and Substring(4) then removes the
                    // first four characters: " And a=1" becomes " a=1", which keeps one leading
                    // space.
                    strRetValue = strRetValue + " And " + strCondition;
                }
            }

            if (strRetValue != "")
            {
                return strRetValue.Substring(4);
            }
            return "";
        }

        /// <summary>
        /// Reads propertyName, or ControlValue by default, from the named control on the parent
        /// form through reflection. It may check the value, then substitutes it into express. An
        /// unknown control or an empty control name gives "" without an error.
        /// </summary>
        private string GetSingleExpress(string controlName, string propertyName, string express, string JudgeDesc, String JudgeExpress, string sJudge,   ref string ErrDesc)
        {
            if (controlName == "")
            {
                return "";
            }

            if (propertyName == "")
            {
                propertyName = "ControlValue";
            }
            Control oControl = this.FindControl(controlName);
            if (oControl == null)
            {
                return "";
            }
            string strValue = oControl.GetType().InvokeMember(propertyName, BindingFlags.GetProperty, null, oControl, null).ToString();
            // When sJudge is "是", "T" or "1", the value is required. An empty value, or a judge
            // expression that evaluates to false, sets ErrDesc to JudgeDesc and returns "".
            if ((sJudge == "是" | sJudge == "T" | sJudge == "1"))
            {
                if (strValue == "")
                {
                    ErrDesc = JudgeDesc;
                    return "";
                }
                else if (JudgeExpress != "")
                {
                    // Every "ControlValue" token in the judge expression is replaced by the raw
                    // value before Tools.NavigateExpress evaluates it. The result must parse as a
                    // bool.
                    JudgeExpress = JudgeExpress.Replace("ControlValue", strValue);
                    Boolean bl = bool.Parse(Convert.ToString(Tools.NavigateExpress(JudgeExpress)));
                    if (bl == false)
                    {
                        ErrDesc = JudgeDesc;
                        return "";
                    }
                }
            }

            if (express == "")
            {
                return "";
            }
            // Single quotes are doubled before "#ConstValue#" is replaced: with express
            // "ShopID='#ConstValue#'" and the value O'B, the result is "ShopID='O''B'".
            return express.Replace("#ConstValue#", strValue.Replace("'", "''"));
        }

        /// <summary>
        /// Searches the parent form's top-level controls and the direct children of any Panel.
        /// Controls nested deeper, or inside other container types, are not found, and the method
        /// returns null.
        /// </summary>
        private Control FindControl(string controlName)
        {
            foreach (Control oControl in ParentForm.Controls)
            {
                if (oControl.Name == controlName) return oControl;
                if (oControl is Panel)
                {
                    foreach (Control subControl in oControl.Controls)
                    {
                        if (subControl.Name == controlName) return subControl;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// OpenSelectForm returns an initialized form. GetXMLEx shows no dialog itself; it only
        /// reads the form's DialogResult and RowCount. It returns true only for OK with at least
        /// one row and disposes the form on both outcomes.
        /// </summary>
        private bool GetXMLEx(int nMustShowForm, System.EventArgs e)
        {
            frmSelect oform = this.OpenSelectForm(nMustShowForm);
            //取消了选择;
            if (oform == null) return false;


            //如果未选择任何内容
            if (oform.DialogResult != System.Windows.Forms.DialogResult.OK || oform.RowCount < 1)
            {
                // NoData is read before Dispose. CloseWhenNoData is true only when RecordNoData
                // had a subscriber at open time, which is the case whenever this branch raises it.
                bool noData = oform.CloseWhenNoData && oform.NoData;
                oform.Dispose();
                this.SelectAll();
                if (noData)
                {
                    this.RecordNoData(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "RecordNoData", e));
                }
                return false;
            }

            gerenalEventAgrs newEvent = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", e);
            newEvent.Xml = oform.ResultXml;

            //文本长度超过40位，截取
            if (oform.RefName.Length >= 40 && this.AutoTrim)
            {
                this.txt.Text = oform.RefName.Substring(0, 40) + "....";
            }
            else
            {
                // Writing txt.Text here raises txt_TextChanged without the ignore flag, which
                // clears RefID and SelectedDataSet. That is why the ID, result XML and selected
                // rows are assigned after it.
                this.txt.Text = oform.RefName;
            }
            this.RefName = oform.RefName;
            this.RefNo = oform.RefNo;
            this.RefID = oform.RefID;
            this.ResultXMl = oform.ResultXml;
            this.IsExclude = oform.IsExclude;
            this.SetExcludeStatus();
            // The form's SelectedDataSet is taken as it stands; OpenSelectForm gave the form a
            // copy, so the control's previous rows were not changed while the form was open.
            this.SelectedDataSet = oform.SelectedDataSet;

            // Both events receive the same argument object, and only EventsName differs between
            // the two calls.
            if (AutoFillControl != null)
            {
                newEvent.EventsName = "AutoFillControl";
                AutoFillControl(this, newEvent);
            }
            if (this.FillControl != null)
            {
                newEvent.EventsName = "FillControl";
                this.FillControl(this, newEvent);
            }
            oform.Dispose();
            return true;
        }

        /// <summary>
        /// Sets the box to white when not excluded, not to the control background that txt_Leave
        /// uses.
        /// </summary>
        private void SetExcludeStatus()
        {
            if (!this.IsExclude)
            {
                this.TextBox.BackColor = Color.White;
            }
            else
            {
                this.TextBox.BackColor = Color.Yellow;
            }
        }
        #region public method

        /// <summary>
        /// Opens with MustShowForm set and returns the form without disposing it or copying any
        /// result into the control.
        /// </summary>
        public frmSelect GetSelectFrom()
        {
            return OpenSelectForm(1);
        }

        #endregion

        /// <summary>
        /// Builds and initializes a frmSelect in a fixed order. It raises SelectFormOpenning, which
        /// may cancel, then fills the empty cached conditions. On a condition error it shows the
        /// message and returns null. It then takes the filter text from the box and copies all
        /// lookup settings into the form.
        /// </summary>
        private frmSelect OpenSelectForm(int nMustShowForm)
        {
            gerenalEventAgrs newAEvent;
            if (this.SelectFormOpenning != null)
            {
                newAEvent = new gerenalEventAgrs(this.Name, this.GetType().Name, "SelectFormOpenning", null);
                SelectFormOpenning(this, newAEvent);
                if (newAEvent.Cancel) return null;
            }

            string ErrDesc = "";
            // The condition is built only while it is empty. A ParentCondition set by a caller or
            // by config is used as it stands and is not rebuilt from GetValue.
            if (ParentCondition == string.Empty)
            {
                this.ParentCondition = this.GetConditionExpress("Condition", ref ErrDesc);
            }

            if (ErrDesc != "")
            {
                RetailMessageBox.ShowError(ErrDesc);
                return null;
            }

            ErrDesc = "";
            if (ParserParentCondition == string.Empty)
            {
                this.ParserParentCondition = this.GetConditionExpress("ParserCondition", ref ErrDesc);
            }

            if (ErrDesc != "")
            {
                RetailMessageBox.ShowError(ErrDesc);
                return null;
            }

            // Text ending in "...." is taken as a shortened display and leaves RefName unchanged,
            // so the filter uses the full name. Text of four characters or fewer is always copied.
            if (txt.Text.Length > 4)
            {
                if (txt.Text.Substring(txt.Text.Length - 4, 4) != "....")
                {
                    this.RefName = this.txt.Text;
                }
            }
            else
            {
                this.RefName = this.txt.Text;
            }
            selectForm = new frmSelect();
            selectForm.FormClosed += new FormClosedEventHandler(selectForm_FormClosed);
            selectForm.FormClosing += new FormClosingEventHandler(selectForm_FormClosing);
            selectForm.TemplateID = this.TempalteID;
            selectForm.Width = this.SelectFormWidth;
            selectForm.Height = this.SelectFormHeight;
            selectForm.SelectedPanelVisible = this.SelectedPanelVisible;
            selectForm.SelectedPanelHeight = this.SelectedPanelHeight;
            selectForm.AllowExclude = this.AllowExclude;
            selectForm.IsExclude = this.IsExclude;
            // The form gets a copy so that cancelling it leaves the control's selected rows
            // untouched.
            if (this.SelectedDataSet != null)
            {
                selectForm.SelectedDataSet = this.SelectedDataSet.Copy();
            }
            else
            {
                selectForm.SelectedDataSet = null;
            }

            selectForm.PageNumber = 1;
            selectForm.MaxSelectCount = this.MaxSelectCount;
            selectForm.CustomSQL = this.CustomSQL;
            selectForm.MultiSelect = (this.intMultiSelect == 1);
            // nMustShowForm is 1 from the select button and GetSelectFrom, and 0 from Enter,
            // double-click and leaving the box.
            selectForm.MustShowForm = (nMustShowForm == 1);
            // The form may close on no data only for implicit opens and only when someone handles
            // RecordNoData.
            selectForm.CloseWhenNoData = (nMustShowForm == 0 && this.RecordNoData != null);
            selectForm.TextLeaving = textLeaving;
            selectForm.AlwaysShowSelForm = this.AlwaysShowSelForm;
            selectForm.CustomDataGridDoubleClick = this.CustomDataGridDoubleClick;
            if (this.CustomDataGridDoubleClick)
            {
                // Each new form gets this subscription, which forwards grid double-clicks as this
                // control's DataGridDoubleClicked.
                selectForm.DataGridDoubleClicked += new CustomEventHandler(selectForm_DataGridDoubleClicked);
            }
            // An empty condition becomes " 1=1 ", so the form always receives a condition that
            // matches every row.
            selectForm.ParentCondition = this.ParentCondition == string.Empty ? " 1=1 " : this.ParentCondition;
            selectForm.ParserParentCondition = this.ParserParentCondition;
            selectForm.FilterText = this.RefName;
            selectForm.FocusOnFilter = this.FocusOnFilter;
            selectForm.IsShowType = this.IsShowType;
            selectForm.TypeTemplateID = this.TypeTemplateID;
            selectForm.CustomWhereCondition = this.CustomWhereCondition;
            selectForm.OwnerForm = this.FindForm();
            selectForm.Init();
            return selectForm;
        }

        /// <summary>
        /// Forwards the form's close as SelectFormClosed, with no reference to the form in the
        /// arguments.
        /// </summary>
        private void selectForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (this.SelectFormClosed != null)
            {
                gerenalEventAgrs newAEvent = new gerenalEventAgrs(this.Name, this.GetType().Name, "SelectFormClosed", null);
                SelectFormClosed(this, newAEvent);
            }
        }

        private void selectForm_DataGridDoubleClicked(object sender, gerenalEventAgrs e)
        {
            if (this.DataGridDoubleClicked != null)
            {
                this.DataGridDoubleClicked(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "DataGridDoubleClicked", sender));
            }
        }

        /// <summary>
        /// Marks the hosting edit form as changed through ControlHelper after a user edit of the
        /// text.
        /// </summary>
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }

        /// <summary>
        /// With IsGetNameByID, the display name for the current ID is fetched through a separate
        /// frmSelect and written to the box. The event is then raised whether or not a name was
        /// looked up.
        /// </summary>
        private void FireValueControlChanged()
        {
            if (this.IsGetNameByID)
            {
                if (!string.IsNullOrEmpty(m_sRefID))
                {
                    // The ID is saved before the text write, because txt_TextChanged resets
                    // m_sRefID, and it is restored right after.
                    string refID = m_sRefID;
                    frmSelect oSelectForm = new frmSelect();
                    oSelectForm.TemplateID = this.TempalteID;
                    oSelectForm.CustomSQL = this.CustomSQL;
                    m_sRefName = oSelectForm.getRefNameByID(refID);
                    this.txt.Text = m_sRefName;
                    m_sRefID = refID;
                }
                else
                {
                    this.txt.Text = string.Empty;
                }
            }
            if (this.ControlValueChanged != null)
            {
                gerenalEventAgrs newAEvent = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "ControlValueChanged", null);
                this.ControlValueChanged(this, newAEvent);
            }
        }
        #endregion

        #region Events
        /// <summary>
        /// The placeholder and formatting are updated even when ignoreTextChange is set. Only
        /// genuine edits mark the form changed and drop the ID and selected rows, so typed text
        /// never keeps an ID from an earlier selection.
        /// </summary>
        private void txt_TextChanged(object sender, System.EventArgs e)
        {
            lblBackCap.Visible = txt.Text == string.Empty;
            FormatText();
            if (ignoreTextChange) return;
            ParentFormChangeCondition();
            // Name and number are cleared only when the box becomes empty. Partial edits keep
            // RefName until the next lookup copies it from the text.
            if (txt.Text == string.Empty)
            {
                this.RefName = string.Empty;
                this.RefNo = string.Empty;
            }
            m_sRefID = "";
            this.SelectedDataSet = null;
        }

        private void RefControl_Resize(object sender, System.EventArgs e)
        {
            this.ResizeSelf();
        }
        #endregion

        #region 重设大小
        /// <summary>
        /// Without icons, layout is left to ControlResizer and the placeholder is repositioned.
        /// With icons, the caption sits on the left, the two buttons on the right, and the text
        /// fills the gap: width 292, caption 60 and buttons 21 each give the text 190 px, with the
        /// select button at 250 and the clear button at 271.
        /// </summary>
        private void ResizeSelf()
        {
            if (!ShowIcon)
            {
                ControlResizer.Resize(this, lblCaption, TextHost, this.AutoCaptionWidth);
                this.SetBackTextLocation();
                return;
            }
            ControlResizer.SetCaptionWidth(this, lblCaption, this.AutoCaptionWidth);
            lblCaption.Top = 0;
            lblCaption.Left = 0;
            btnSelect.Top = 0;
            btnSelect.Left = this.Width - btnSelect.Width - btnClear.Width;
            btnClear.Top = 0;
            btnClear.Left = this.Width - btnClear.Width;
            TextHost.Top = 0;
            TextHost.Left = lblCaption.Width;
            TextHost.Width = this.Width - lblCaption.Width - btnSelect.Width - btnClear.Width;
            TextHost.Height = ApplicationConstraints.DetailSubControlHeight;
        }

        /// <summary>
        /// 文本列中排放的控件：文本框，或触摸屏样式子类包在文本框外的边框（URefControl）
        /// </summary>
        private Control TextHost
        {
            // The box itself when it sits directly in this control, otherwise its parent. Layout
            // moves that parent so that anything wrapped around the box moves with it.
            get { return txt.Parent == null || txt.Parent == this ? (Control)txt : txt.Parent; }
        }

        #endregion

        #region Properties

        public string FormatType
        {
            get { return this._formatType; }
            set { this._formatType = value; }
        }

        public string Format
        {
            get { return this._format; }
            set { this._format = value; }
        }

        /// <summary>
        /// The getter reports "True" or "False" from ReadOnly. The setter parses any value with
        /// Tools.GetBoolColumnValue, and a failure there means disabled. It toggles both buttons,
        /// TabStop and ShowIcon, and ShowIcon lays the control out again.
        /// </summary>
        public string EnableControl
        {
            get
            {
                return (!this.txt.ReadOnly).ToString();
            }
            set
            {
                bool enabled = false;
                try
                {
                    enabled = Tools.GetBoolColumnValue(value);
                }
                catch
                {
                    enabled = false;
                }
                this.txt.ReadOnly = !enabled;
                this.btnSelect.Enabled = enabled;
                this.btnClear.Enabled = enabled;
                this.TabStop = enabled;
                if (!enabled)
                {
                    this.ShowIcon = false;
                }
                else
                {
                    this.ShowIcon = true;
                }
                this.Refresh();
            }
        }

        /// <summary>
        /// Setting 0 also hides the selected-rows panel; other values leave that panel setting as
        /// it was.
        /// </summary>
        public int MultiSelect
        {
            get { return this.intMultiSelect; }
            set
            {
                this.intMultiSelect = value;
                if (value == 0)
                {
                    this.SelectedPanelVisible = false;
                }
            }
        }

        public bool CustomDataGridDoubleClick
        {
            get { return this.customDataGridDoubleClick; }
            set { this.customDataGridDoubleClick = value; }
        }

        public bool UseTextValue
        {
            get { return this._useTextValue; }
            set { this._useTextValue = value; }
        }

        public bool FocusOnFilter
        {
            get { return this._focusOnFilter; }
            set { this._focusOnFilter = value; }
        }

        /// <summary>
        /// Hiding sets both button widths to 0, so ResizeSelf gives their space to the text.
        /// Showing restores 21 px each.
        /// </summary>
        [Category("Appearance"), DefaultValue(true), Bindable(false), Description("是否显示选择的图标")]
        public bool ShowIcon
        {
            get { return this._showIcon; }
            set
            {
                this._showIcon = value;
                this.btnSelect.Visible = value;
                this.btnSelect.Width = value ? 21 : 0;
                this.btnClear.Visible = value;
                this.btnClear.Width = value ? 21 : 0;
                ResizeSelf();
            }
        }

        public string ParentCondition
        {
            get { return this.m_parentCondition; }
            set { this.m_parentCondition = value; }
        }

        public string ParserParentCondition
        {
            get { return this.m_parserparentCondition; }
            set { this.m_parserparentCondition = value; }
        }

        /// <summary>
        /// The getter returns the text when UseTextValue is set, otherwise RefID. In the setter the
        /// text write goes through txt_TextChanged, which resets m_sRefID unless IgnoreTextChange
        /// is set. The event is raised last, after any name lookup.
        /// </summary>
        public string ControlValue
        {
            get
            {
                if (this.UseTextValue)
                {
                    return this.TextBox.Text;
                }
                return m_sRefID;
            }
            set
            {
                m_sRefID = value;
                if (this.UseTextValue)
                {
                    this.TextBox.Text = value;
                }
                FireValueControlChanged();
            }
        }

        /// <summary>
        /// 启用或停用输入（查询条件联动）
        /// </summary>
        public void Enable(bool enable)
        {
            this.Enabled = enable;
        }

        public bool AutoTrim
        {
            get { return this.autoTrim; }
            set { this.autoTrim = value; }
        }

        public frmSelect SelectForm
        {
            get { return this.selectForm; }
            set { this.selectForm = value; }
        }

        /// <summary>
        /// Returns the stored name field directly, without the null-to-empty step of the RefName
        /// getter.
        /// </summary>
        [Category("Appearance"), Description("文本内容2"), DefaultValue(""), Bindable(false)]
        public string MyText
        {
            get { return m_sRefName; }
        }

        /// <summary>
        ///设置或者获取本参照的ID
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("参照的ID"),
            Description("设置或者获取本参照的ID")]
        public string RefID
        {
            get { return m_sRefID; }
            set { m_sRefID = value; }
        }

        /// <summary>
        ///设置或者获取本参照的编号
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("参照的编号"),
            Description("设置或者获取本参照的编号")]
        public string RefNo
        {
            get { return m_sRefNo; }
            set { m_sRefNo = value; }
        }

        /// <summary>
        ///设置或者获取本参照的名称
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("参照的名称"),
            Description("设置或者获取本参照的名称")]
        public string RefName
        {
            get
            {
                if (m_sRefName == null)
                {
                    m_sRefName = "";
                }
                return m_sRefName;
            }
            // The write happens with ignoreTextChange set, so showing a name keeps the current ID.
            // The flag is set back to false afterwards.
            set
            {
                this.ignoreTextChange = true;
                this.txt.Text = value;
                m_sRefName = value;
                this.ignoreTextChange = false;
            }
        }

        /// <summary>
        ///设置或者获取参照模板标识符
        /// </summary>
        /// <returns></returns>
        public string TempalteID
        {
            get { return m_sTempalteID; }
            // A new template clears the cached ParentCondition so that the next open rebuilds it;
            // ParserParentCondition is kept.
            set
            {
                m_sTempalteID = value;
                m_parentCondition = string.Empty; //模板ID改变,重置条件
            }
        }

        /// <summary>
        ///设置或者获取本参照的是否允许在选择完成后自动添加Tab键的操作
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue(true),
            Description("设置或者获取本参照的是否允许在选择完成后自动添加Tab键的操作")]
        public bool AllowTabKey
        {
            get { return _allowTabKey; }
            set { _allowTabKey = value; }
        }

        public string PageNumber
        {
            get { return sPageNumber; }
            set { sPageNumber = value; }
        }

        public TextBox TextBox
        {
            get { return this.txt; }
        }

        public String InincludedSQL
        {
            get { return strInincludedSQL; }
            set { strInincludedSQL = value; }
        }

        public bool AutoCaptionWidth
        {
            get { return this._bAutoCaptionWidth; }
            set { _bAutoCaptionWidth = value; }
        }

        /// <summary>
        /// Non-numeric, zero, negative or too large values fall back to the 256 cap: "300" gives
        /// 256, "abc" gives 256, "20" gives 20.
        /// </summary>
        public string TextMaxLen
        {
            get
            {
                return this.txt.MaxLength.ToString();
            }
            set
            {
                int iMaxLen = 0;
                try
                {
                    iMaxLen = Convert.ToInt32(value);
                }
                catch
                {
                    iMaxLen = 0;
                }
                if (iMaxLen <= 0 || iMaxLen > _iMaxLen)
                {
                    this.txt.MaxLength = _iMaxLen;
                }
                else
                {
                    this.txt.MaxLength = iMaxLen;
                }
            }
        }

        public bool SelectedPanelVisible
        {
            get { return _selectedPanelVisible; }
            set { _selectedPanelVisible = value; }
        }

        public int SelectFormWidth
        {
            get { return _selectFormWidth; }
            set { _selectFormWidth = value; }
        }

        public int SelectFormHeight
        {
            get { return _selectFormHeight; }
            set { _selectFormHeight = value; }
        }

        public int SelectedPanelHeight
        {
            get { return _selectedPanelHeight; }
            set { _selectedPanelHeight = value; }
        }

        public bool AllowExclude
        {
            get { return _allowExclude; }
            set { _allowExclude = value; }
        }

        public bool IsExclude
        {
            get { return _isExclude; }
            set { _isExclude = value; }
        }

        public String CustomSQL
        {
            get { return this.customSQL; }
            set { this.customSQL = value; }
        }

        public DataSet SelectedDataSet
        {
            get { return this.dsSelected; }
            set { this.dsSelected = value; }
        }

        public int MaxSelectCount
        {
            get { return this.maxSelectCount; }
            set { this.maxSelectCount = value; }
        }

        public bool AllowNull
        {
            get { return this._allowNull; }
            set { this._allowNull = value; }
        }

        public bool IsGetNameByID
        {
            get { return this._isGetNameByID; }
            set { this._isGetNameByID = value; }
        }

        public bool IsShowType
        {
            get { return this._isShowType; }
            set { this._isShowType = value; }
        }

        public String TypeTemplateID
        {
            get { return this._strTypeTemplateID; }
            set { this._strTypeTemplateID = value; }
        }

        public String InitControlValueSQL
        {
            get { return this.strInitControlValueSQL; }
            set { this.strInitControlValueSQL = value; }
        }

        public bool AlwaysShowSelForm
        {
            get { return _AlwaysShowSelForm; }
            set { _AlwaysShowSelForm = value; }
        }

        public String ClearTextWhenLeave
        {
            get { return this._ClearTextWhenLeave; }
            set { this._ClearTextWhenLeave = value; }
        }

        public String ResultXMl
        {
            get { return this.strResultXML; }
            set { this.strResultXML = value; }

        }

        public string CustomWhereCondition
        {
            get { return this.strWhereCondition; }
            set { strWhereCondition = value; }
        }

        #endregion

        #region Constructes
        /// <summary>
        /// 是否显示下划线
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue(true),
            Description("是否显示下划线")]
        public bool ShowLine
        {
            get { return this.m_showLine; }
            set { this.m_showLine = value; }
        }



        /// <summary>
        /// 是否清空控件的值 0-默认填写上级的参数值并使控件只读
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("1"),
            Description("是否清空控件的值")]
        public string Isclear
        {
            get { return this.sIsClear; }
            set { this.sIsClear = value; }
        }
        /// <summary>
        /// 设置标题
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("标　题"),
            Description("设置标题")]
        public string Caption
        {
            // The tooltip takes the caption only while no tooltip is set; a later caption change
            // does not replace it.
            get
            {
                return lblCaption.Text;
            }
            set
            {
                lblCaption.Text = value;
                if (this.toolTip1.GetToolTip(this) == "")
                {
                    this.toolTip1.SetToolTip(this, value);
                }
                this.ResizeSelf();
            }
        }

        [Bindable(false), Category("Appearance"), DefaultValue(""), Description("提示文本")]
        public string ToolTips
        {
            get
            {
                return this.toolTip1.GetToolTip(this);
            }
            set
            {
                this.toolTip1.SetToolTip(this, value);
            }
        }

        /// <summary>
        ///设置参照文本框提示信息，显示在文本框中
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"), DefaultValue("提示信息"),
            Description("设置参照文本框提示信息，显示在文本框中")]
        public string BackText
        {
            // Returns the typed text when there is any, otherwise the placeholder text.
            get
            {
                string strRetValue = "";
                if (this.txt.Text == "")
                {
                    if (this.lblBackCap.Text != "")
                    {
                        strRetValue = this.lblBackCap.Text;
                    }
                }
                else
                {
                    strRetValue = txt.Text;
                }
                return strRetValue;
            }
            set
            {
                // The placeholder label becomes a child of the text box on the first call only,
                // and later calls just update its text and position.
                this.lblBackCap.Text = value;
                if (this.txt.Controls.IndexOf(this.lblBackCap) == -1)
                {
                    this.txt.Controls.Add(this.lblBackCap);
                }
                SetBackTextLocation();
            }
        }

        /// <summary>
        /// Insets the placeholder 4 px from the left and 2 px from the top of the text box: a box
        /// 190 px wide gives a label 184 px wide.
        /// </summary>
        private void SetBackTextLocation()
        {
            lblBackCap.Location = new Point(4, 2);
            lblBackCap.Width = this.txt.Width - 6;
            lblBackCap.Height = this.txt.Height - 3;
        }

        #endregion

        /// <summary>
        /// 自由查询参照条件对应关系(左括号)
        /// </summary>
        /// <returns></returns>
        public string LMark
        {
            get { return this.strLMark; }
            set { this.strLMark = value; }
        }

        /// <summary>
        /// 自由查询参照条件对应关系(右括号)
        /// </summary>
        /// <returns></returns>
        public string RMark
        {
            get { return this.strRMark; }
            set { this.strRMark = value; }
        }

        /// <summary>
        /// 自由查询参照运算符
        /// </summary>
        /// <returns></returns>
        public string Operator
        {
            get { return this.strOperator; }
            set { this.strOperator = value; }
        }

        /// <summary>
        /// 是否必须输入项
        /// </summary>
        /// <returns></returns>
        [Bindable(false), Category("Appearance"),
            DefaultValue(""),
            Description("是否必须输入项")]
        public string Mustinput
        {
            // Returns a message, the resource prefix followed by the caption, only when the value
            // is "1" and no ID is chosen; otherwise it returns "". Typed text without an ID still
            // counts as missing.
            get
            {
                if (this.sMustInput.Equals("1"))
                {
                    if (this.RefID == null || this.RefID.Equals(""))
                    {
                        return UFIDA_Retail_Components.RES_STR_INFO_0335 + this.lblCaption.Text;
                    }
                    else
                    {
                        return "";
                    }
                }
                else
                {
                    return "";
                }
            }
            set
            {
                sMustInput = value;
            }
        }

        /// <summary>
        /// 设置参照下拉文本框获得光标后的中英文状态
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_Enter(object sender, System.EventArgs e)
        {
            // The IME mode is set before the read-only check, so it changes even for a read-only
            // box; the colour change is skipped for one.
            this.txt.ImeMode = System.Windows.Forms.ImeMode.KatakanaHalf;
            if (this.txt.ReadOnly)
            {
                return;
            }
            if (this.IsExclude)//排除状态参照的颜色改变为 黄色
            {
                this.txt.BackColor = Color.Yellow;
            }
            else
            {
                this.txt.BackColor = System.Drawing.SystemColors.Window;
            }
        }

        #region IQueryControl Members

        /// <summary>
        /// Separator between the ID, name and number in QueryValue: ID "12", name "Tea" and number
        /// "N1" give "12{##}Tea{##}N1".
        /// </summary>
        string splitter = "{##}";
        public string QueryValue
        {

            get
            {
                return RefID + splitter + RefName + splitter + RefNo;
            }
            set
            {
                // Empty parts are dropped by the split, so a value with an empty ID, name or
                // number, such as "{##}Tea{##}N1", gives fewer than three parts and is ignored
                // without changing anything.
                string[] vals = value.Split(new string[] { splitter }, StringSplitOptions.RemoveEmptyEntries);
                if (vals.Length != 3)
                {
                    return;
                }
                RefID = vals[0];
                RefName = vals[1];
                RefNo = vals[2];

            }
        }
        int conSpan = 1;
        /// <summary>
        /// Only stored and returned here.
        /// </summary>
        public int ColSpan
        {
            get
            {
                return conSpan;
            }
            set
            {
                conSpan = value;
            }
        }
        #endregion

        /// <summary>
        /// The text write raises txt_TextChanged without the ignore flag, so the form is marked
        /// changed. The ID, name and number are then emptied explicitly before ContentClear is
        /// raised.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            //清空选中区域的值
            this.SelectedDataSet = null;
            //清空文本显示值
            this.TextBox.Text = String.Empty;
            //清空文本的ID等
            this.RefID = String.Empty;
            this.RefName = String.Empty;
            this.RefNo = String.Empty;

            if (ContentClear != null)
            {
                ContentClear(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "ContentClear", sender));
            }
        }

        /// <summary>
        /// Runs InitControlValueSQL on the SysConn connection and uses only the first row. It loads
        /// the template file from DataPath\xml\Refer and applies the resource file for the UI
        /// culture. Each column of that row is appended as a child element before the fill events
        /// are raised. Any exception is logged and swallowed.
        /// </summary>
        public void InitControlValue()
        {
            if (string.IsNullOrEmpty(this.InitControlValueSQL))
            {
                return;
            }
            try
            {
                DataTable dtValue = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), this.InitControlValueSQL);
                if (dtValue == null || dtValue.Rows.Count == 0)
                {
                    return;
                }

                XmlDocument xmlDom = new XmlDocument();
                string strFileName = Convert.ToString(SysPara.GetSysPara("DataPath")) + "\\xml\\Refer\\" + this.TempalteID + ".xml";
                xmlDom.Load(strFileName);
                Tools.ApplyXmlResource(xmlDom, Tools.GetResFile(strFileName, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                foreach (DataColumn column in dtValue.Columns)
                {
                    XmlElement valueElement = xmlDom.CreateElement(column.ColumnName);
                    valueElement.InnerText = dtValue.Rows[0][column.ColumnName].ToString();
                    xmlDom.DocumentElement.AppendChild(valueElement);
                }
                // The ID, number and name are set only when all three columns exist. RefName is
                // written last through its setter, so the ID survives the text change.
                if (dtValue.Columns.Contains("RefID")
                    && dtValue.Columns.Contains("RefNo")
                    && dtValue.Columns.Contains("RefName"))
                {
                    this.RefID = Tools.GetStringColumnValue(dtValue.Rows[0]["RefID"]);
                    this.RefNo = Tools.GetStringColumnValue(dtValue.Rows[0]["RefNo"]);
                    this.RefName = Tools.GetStringColumnValue(dtValue.Rows[0]["RefName"]);
                }

                gerenalEventAgrs newEvent = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", this);
                newEvent.Xml = xmlDom.OuterXml;
                if (this.AutoFillControl != null)
                {
                    newEvent.EventsName = "AutoFillControl";
                    this.AutoFillControl(this, newEvent);
                }
                if (this.FillControl != null)
                {
                    newEvent.EventsName = "FillControl";
                    this.FillControl(this, newEvent);
                }
            }
            catch (System.Exception exc)
            {
                Logger.WriteLine("UFIDA.Retail.Components.InitControlValue:" + exc.Message);
            }
        }
        #endregion

        #region Apply XML resource

        /// <summary>
        /// Delegates to the element overload and then runs InitControlValue. A node that is not an
        /// XmlElement arrives as null, and the overload returns at once for it.
        /// </summary>
        public void InitControl(XmlNode configNode)
        {
            this.InitControl(configNode as System.Xml.XmlElement);
            this.InitControlValue();
        }

        /// <summary>
        /// A Type attribute of "SQL" only sets CustomSQL and returns before any other setting and
        /// before InitControlValue. Other nodes apply the Format and TextMaxLen attributes first,
        /// then the child elements in document order, so a later element overrides an earlier one.
        /// </summary>
        public void InitControl(System.Xml.XmlElement configNode)
        {
            if (configNode == null)
            {
                return;
            }
            String strType = configNode.GetAttribute("Type");
            if (strType.ToUpper() == "SQL")
            {
                this.CustomSQL = configNode.GetAttribute("Value");
                return;
            }
            if (configNode.Attributes["Format"] != null)
            {
                this.Format = configNode.Attributes["Format"].Value;
            }
            if (configNode.Attributes["TextMaxLen"] != null)
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLen"].Value;
            }
            foreach (System.Xml.XmlNode oElement in configNode.ChildNodes)
            {
                switch (oElement.Name)
                {
                    // Hides the buttons without changing _showIcon, so ResizeSelf still lays out
                    // for visible icons, but with zero-width buttons.
                    case "ShowIcon":
                        {
                            string strDisable = ((System.Xml.XmlElement)oElement).GetAttribute("Value");
                            if (strDisable != null && strDisable.ToUpper().Equals("FALSE"))
                            {
                                this.btnSelect.Width = 0;
                                this.btnSelect.Visible = false;
                                this.btnClear.Width = 0;
                                this.btnClear.Visible = false;
                            }
                            break;
                        }
                    // The TempalteID setter clears ParentCondition, so a ParentCondition element
                    // placed before Template in the config is lost.
                    case "Template":
                        this.TempalteID = ((System.Xml.XmlElement)oElement).GetAttribute("Value");
                        break;
                    case "PageNumber":
                        this.PageNumber = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "RefName":
                        this.RefName = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "RefNo":
                        this.RefNo = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "RefID":
                        this.RefID = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "ParentCondition":
                        this.ParentCondition = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "GetValue":
                        this.m_oGetValueElement = (XmlElement)oElement;
                        break;
                    case "FocusOnFilter":
                        // Convert.ToBoolean and Convert.ToInt32 in these cases throw on malformed
                        // values, and the exception leaves InitControl before later elements are
                        // applied.
                        this.FocusOnFilter = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "FormatType":
                        this.FormatType = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "Format":
                        this.Format = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "AutoCaptionWidth":
                        this.AutoCaptionWidth = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "UseTextValue":
                        this.UseTextValue = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "TextMaxLen":
                        this.TextMaxLen = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "CustomDataGridDoubleClick":
                        this.CustomDataGridDoubleClick = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "SelectFormWidth":
                        this.SelectFormWidth = Convert.ToInt32(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "SelectFormHeight":
                        this.SelectFormHeight = Convert.ToInt32(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "SelectedPanelHeight":
                        this.SelectedPanelHeight = Convert.ToInt32(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "AllowExclude":
                        this.AllowExclude = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "SelectedPanelVisible":
                        this.SelectedPanelVisible = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "CustomSQL":
                        this.CustomSQL = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    case "MaxSelectCount":
                        this.MaxSelectCount = Convert.ToInt32(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "AutoTrim":
                        this.AutoTrim = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "FillControlOnTextLeave":
                        this.FillControlOnTextLeave = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "AllowNull":
                        this.AllowNull = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "IsGetNameByID":
                        this.IsGetNameByID = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        break;
                    case "IsShowType":
                        this.IsShowType = Convert.ToBoolean(Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement));
                        // The 800 by 600 size applies only when the config has no SelectFormWidth
                        // or SelectFormHeight child. Explicit values win in either order.
                        if (configNode.SelectSingleNode("SelectFormWidth") == null)
                            this.SelectFormWidth = 800;
                        if (configNode.SelectSingleNode("SelectFormHeight") == null)
                            this.SelectFormHeight = 600;
                        break;
                    case "TypeTemplate":
                        this.TypeTemplateID = ((System.Xml.XmlElement)oElement).GetAttribute("Value");
                        break;
                    case "InitControlValue":
                        this.InitControlValueSQL = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    // bDisable is passed to EnableControl, so true makes the box editable. A
                    // SysPara value equal to the parameter, ignoring case, gives true, and an
                    // empty Value leaves true. Any Type other than the two handled also leaves
                    // true.
                    case "CustomEnableControl":
                        {
                            string strValue = ((System.Xml.XmlElement)oElement).GetAttribute("Value");
                            string strName = ((System.Xml.XmlElement)oElement).GetAttribute("Name");
                            string strCSFType = ((System.Xml.XmlElement)oElement).GetAttribute("Type");
                            bool bDisable = true;
                            switch (strCSFType)
                            {
                                case "SysPara":
                                    if ((strValue != null) && strValue.Length > 0)
                                    {
                                        if (Tools.GetStringSysPara(strName).ToLower() == strValue.ToLower())
                                        {
                                            bDisable = true;
                                        }
                                        else
                                        {
                                            bDisable = false;
                                        }
                                    }
                                    break;
                                case "SysParaLogic":
                                    if (SysPara.ExecuteParamLogic(strName) == true)
                                    {
                                        bDisable = true;
                                    }
                                    else
                                    {
                                        bDisable = false;
                                    }
                                    break;
                            }
                            this.EnableControl = bDisable.ToString();
                        }
                        break;
                    case "CustomWhereCondition":
                        this.CustomWhereCondition = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                        break;
                    // A value that is not an integer leaves MultiSelect at its current value.
                    case "MultiSelect"://XML 中默认未设置该值为1，防止选中多项
                        {
                            string strvalue = Retail.Common.Tools.GetControlInitValue((System.Xml.XmlElement)oElement);
                            int result = 1;
                            if (int.TryParse(strvalue, out result))
                            {
                                MultiSelect = Convert.ToInt32(strvalue);
                            }
                        }
                        break;
                }
            }
            this.InitControlValue();
        }

        public void SetFocus()
        {
            this.txt.Focus();
        }
        #endregion

        private void lblBackCap_GotFocus(object sender, EventArgs e)
        {
            this.txt.Focus();
        }

        /// <summary>
        /// Hides Control.Focus, so calls through a RefControl reference move focus into the text
        /// box, while calls through a Control reference use the base method.
        /// </summary>
        public void Focus()
        {
            this.txt.Focus();
        }

        /// <summary>
        /// Passes the form's own closing arguments on, so a subscriber can set Cancel and keep the
        /// form open.
        /// </summary>
        public void selectForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (this.SelectFormClosing != null)
            {
                this.SelectFormClosing(this, e);
            }
        }

        /// <summary>
        /// define selectButton which can open selectForm
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void btnSelect_Click(object sender, EventArgs e)
        {
            // Opens with MustShowForm set. After a selection with AllowTabKey, Tab moves focus on;
            // a cancel, an empty result or AllowTabKey being off returns focus to the text box.
            if (GetXMLEx(1, e) && this.AllowTabKey)
            {
                System.Windows.Forms.SendKeys.Flush();
                if (this.FindForm() != null)
                {
                    this.FindForm().Activate();
                }
                System.Windows.Forms.SendKeys.Send("{Tab}");
            }
            else
            {
                this.txt.Focus();
            }
        }
    }
}
