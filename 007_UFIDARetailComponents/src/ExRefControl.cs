/*
 * A lookup field for WinForms: a caption, a borderless text box with a hint label, and buttons to
 * open a selection form and to clear the value. Pressing Enter, double-clicking, clicking the
 * select button, or leaving the box with unmatched text all go through GetXMLEx. GetXMLEx has
 * OpenSelectForm build a frmItemType, copies RefName, RefNo, RefID and the selected rows back on
 * OK, and then raises AutoFillControl and FillControl. Editing the text by hand empties RefID, so
 * a non-empty RefID means the current value came from a selection. InitControl reads XML settings
 * and then InitControlValue may preload a value from SQL.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail;
using System.Reflection;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Implements focus, value, format, query and resize contracts, so a host form can drive every
    /// ExRefControl through the same interfaces it uses for its other input controls.
    /// </summary>
    public class ExRefControl : System.Windows.Forms.UserControl, IFocusable, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IQueryControl, UFIDA.Retail.Interfaces.IResizableControl
    {
        #region 控件字段

        private System.Windows.Forms.Button btnSelect;
        private System.Windows.Forms.Label lblCaption;
        private System.Windows.Forms.Label lblBackCap;
        private System.Windows.Forms.TextBox txt;
        /// <summary>
        /// When true, txt_TextChanged still toggles the hint and formats the text, but it skips
        /// marking the form changed and keeps RefID and SelectedDataSet. RefName's setter sets this
        /// around its own text write.
        /// </summary>
        private bool ignoreTextChange;
        private System.Windows.Forms.ToolTip toolTip1;
        /// <summary>
        /// The "GetValue" child element from the configuration. GetConditionExpress reads its
        /// "Condition" and "ParserCondition" children to build filters from other controls on the
        /// form.
        /// </summary>
        private XmlElement m_oGetValueElement;
        private System.Windows.Forms.Button btnClear;
        private bool textLeaving;
        private System.ComponentModel.IContainer components;

        #endregion

        #region SelectForm Events

        /// <summary>
        /// 当SelectForm即将打开时发生。
        /// </summary>
        public event CustomEventHandler SelectFormOpenning;

        /// <summary>
        /// 当SelectForm已经关闭时发生
        /// </summary>
        public event CustomEventHandler SelectFormClosed;

        /// <summary>
        /// 当SelectForm被关闭前发生。
        /// </summary>
        public event System.Windows.Forms.FormClosingEventHandler SelectFormClosing;

        #endregion

        #region IReferControl 成员

        /// <summary>
        /// 当ControlValue发生变化时发生。
        /// </summary>
        public event CustomEventHandler ControlValueChanged;
        /// <summary>
        /// 当选择框关闭并且返回DialogResult.OK时发生。
        /// </summary>
        public event CustomEventHandler FillControl;
        /// <summary>
        /// 当初始化控件的值时，发生。
        /// </summary>
        public event CustomEventHandler AutoFillControl;
        /// <summary>
        /// 当选择框中双击了一个导航行时发生。
        /// </summary>
        public event CustomEventHandler DataGridDoubleClicked;
        /// <summary>
        /// 当前焦点离开文本框时发生。
        /// </summary>
        public event CustomEventHandler TextLeave;

        /// <summary>
        /// 当控件的值清空时发生。
        /// </summary>
        public event CustomEventHandler ContentClear;

        /// <summary>
        /// 是否忽略文本框的内容变化。
        /// </summary>
        public bool IgnoreTextChange
        {
            // Public view of ignoreTextChange. RefName's setter always leaves it false when it
            // finishes, so a true value set here lasts only until the next RefName assignment.
            get { return ignoreTextChange; }
            set { ignoreTextChange = value; }
        }
        #endregion

        #region UI 对外属性
        /// <summary>
        /// 获取控件中的按钮
        /// </summary>
        public System.Windows.Forms.Button SelectButton
        {
            get { return btnSelect; }
        }

        /// <summary>
        /// Defaults to true, so leaving the text box with typed but unmatched text starts a lookup.
        /// See txt_Leave.
        /// </summary>
        bool _fillControlOnTextLeave = true;
        /// <summary>
        /// 鼠标焦点离开控件时，自动匹配参照
        /// </summary>
        public bool FillControlOnTextLeave
        {
            get { return _fillControlOnTextLeave; }
            set { _fillControlOnTextLeave = value; }
        }

        /// <summary>
        /// Only the exact string "1" turns on the required check in Mustinput. Any other value,
        /// including "true", leaves the field optional.
        /// </summary>
        string sMustInput = "";
        string strOperator = "";
        string strLMark = "";
        string strRMark = "";


        /// <summary>
        /// Mirrors the visibility of both buttons. ResizeSelf reads it to choose between manual
        /// layout and the shared resizer.
        /// </summary>
        bool _showIcon = true;
        bool m_showLine = true;
        string sIsClear = "1";

        /// <summary>
        /// 设置或者获取本参照父参照的条件表达式
        /// </summary>
        string m_parentCondition = string.Empty;

        /// <summary>
        /// 设置或者获取本参照父参照的条件表达式
        /// </summary>
        string m_parserparentCondition = string.Empty;
        #endregion

        #region 重载事件

        /// <summary>
        /// Only defers to the base class. txt_KeyDown calls it for every key except Enter and the
        /// swallowed keys, so handlers of this control's own KeyDown see keys typed into the inner
        /// text box.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
        }

        #endregion

        #region 构造函数
        public ExRefControl()
        {
            // The child controls must exist before ApplyUIText writes the caption, so
            // InitializeComponent has to run first.
            InitializeComponent();
            this.ApplyUIText();
            this.CustomApplyUIText();

            ignoreTextChange = false;

            // Keeps the box's background in step with its editable state whenever ReadOnly
            // changes, including the change made by the EnableControl setter.
            this.txt.ReadOnlyChanged += new EventHandler(txt_ReadOnlyChanged);
            // With AutoSize off, the text box keeps the fixed height from ApplicationConstraints
            // instead of sizing itself to its font. ResizeSelf sets the same height again.
            this.txt.AutoSize = false;
            this.txt.Height = ApplicationConstraints.DetailSubControlHeight;
        }

        /// <summary>
        /// 重写只读属性
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void txt_ReadOnlyChanged(object sender, EventArgs e)
        {
            // A read-only box takes the control's own background so it looks like a label. An
            // editable box uses the system window color.
            if (this.txt.ReadOnly)
            {
                this.txt.BackColor = this.BackColor;
            }
            else
            {
                this.txt.BackColor = SystemColors.Window;
            }
            this.txt.Invalidate();
        }

        /// <summary>
        /// Focus given to the user control as a whole is passed on to the inner text box, which is
        /// where typing and key handling happen.
        /// </summary>
        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            this.txt.Focus();
        }

        string _formatType;
        /// <summary>
        /// 设置或者获取本文本框的类型
        /// </summary>
        public string FormatType
        {
            get { return _formatType; }
            set { _formatType = value; }
        }

        string _format;
        /// <summary>
        /// 设置/获取格式化参数
        /// </summary>
        public string Format
        {
            get { return _format; }
            set { _format = value; }
        }

        /// <summary>
        /// 本文本框的是否是可用状态。
        /// </summary>
        public string EnableControl
        {
            get
            {
                // Returns bool.ToString(), so the result is exactly "True" or "False". OnPaint
                // compares with "True", and txt_Leave upper-cases and compares with "TRUE".
                return (!this.txt.ReadOnly).ToString();
            }
            set
            {
                Boolean isReadOnly = false;
                // If the Tools helper throws on the given text, the flag falls back to false,
                // which leaves the control locked.
                try { isReadOnly = UFIDA.Retail.Common.Tools.GetBoolColumnValue(value); }
                catch { isReadOnly = false; }
                // A true flag makes the text editable, enables both buttons, makes the control a
                // tab stop and shows the icons. A false flag does the reverse. Refresh repaints
                // the caption color that OnPaint picks from this state.
                this.txt.ReadOnly = !isReadOnly;
                this.btnSelect.Enabled = isReadOnly;
                this.btnClear.Enabled = isReadOnly;
                this.TabStop = isReadOnly;
                if (!isReadOnly)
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

        //interface
        [Category("Appearance"), Description("是否必须输入项"),
         Bindable(false), DefaultValue("")]
        public string Mustinput
        {
            get
            {
                // Returns a message only when the field is required and RefID is empty. The
                // message is a resource text followed by the caption. Typed text that was never
                // matched leaves RefID empty, so it still counts as missing.
                if (this.sMustInput.Equals("1"))
                {
                    if ((this.RefID == null) || this.RefID.Equals(""))
                        return UFIDA_Retail_Components.RES_STR_INFO_0335 + this.lblCaption.Text;
                    else
                        return "";
                }
                else
                    return "";
            }
            set
            {
                this.sMustInput = value;
            }
        }


        /// <summary>
        /// 参照表达式文本框的操作符。
        /// </summary>
        public string Operator
        {
            get
            {
                return this.strOperator;
            }
            set
            {
                this.strOperator = value;
            }
        }

        /// <summary>
        /// 与表达式文本框的左通配符相关
        /// </summary>
        public string LMark
        {
            get
            {
                return this.strLMark;
            }
            set
            {
                this.strLMark = value;
            }
        }

        int intMultiSelect = 0;
        /// <summary>
        /// 是否可以批量选择
        /// </summary>
        public int MultiSelect
        {
            get
            {
                return intMultiSelect;
            }
            set
            {
                // Setting 0 also forces SelectedPanelVisible to false. A non-zero value leaves
                // SelectedPanelVisible as it was.
                intMultiSelect = value;
                if (value == 0)
                {
                    SelectedPanelVisible = false;
                }
            }
        }

        bool customDataGridDoubleClick = false;
        /// <summary>
        /// 是否在双击时发生，Enter事件。
        /// </summary>
        public bool CustomDataGridDoubleClick
        {
            get { return customDataGridDoubleClick; }
            set { customDataGridDoubleClick = value; }
        }

        bool _useTextValue = false;
        /// <summary>
        /// 是否启用文本值机制
        /// </summary>
        public bool UseTextValue
        {
            get { return _useTextValue; }
            set { _useTextValue = value; }
        }
        bool _focusOnFilter = false;
        /// <summary>
        /// 是否控制焦点停在搜索文本框中。
        /// </summary>
        public bool FocusOnFilter
        {
            get { return _focusOnFilter; }
            set { _focusOnFilter = value; }
        }




        /// <summary>
        /// 与表达式文本框的右通配符相关
        /// </summary>
        public string RMark
        {
            get
            {
                return this.strRMark;
            }
            set
            {
                this.strRMark = value;
            }
        }

        /// <summary>
        /// 本参照是否显示小图标。
        /// </summary>
        [Description("是否显示选择的图标"),
        DefaultValue(true),
        Bindable(false), Category("Appearance")]

        public bool ShowIcon
        {
            get
            {
                return _showIcon;
            }
            set
            {
                // Both buttons take a width of 21 when shown and 0 when hidden. ResizeSelf then
                // gives the freed space to the text box, or hands layout to ControlResizer when
                // the icons are off.
                _showIcon = value;
                this.btnSelect.Visible = value;
                this.btnSelect.Width = value ? 21 : 0;
                this.btnClear.Visible = value;
                this.btnClear.Width = value ? 21 : 0;
                this.ResizeSelf();
            }
        }

        /// <summary>
        /// 本参照是否显示下划线
        /// </summary>
        [Category("Appearance"), Description("是否显示下划线"),
        DefaultValue(true),
        Bindable(false)]
        public bool ShowLine
        {
            get
            {
                return m_showLine;
            }
            set
            {
                m_showLine = value;
            }
        }


        /// <summary>
        /// 是否清空文本框的值。
        /// </summary>
        [Category("Appearance"), Description("是否清空控件的值"),
        DefaultValue("1"),
        Bindable(false)]
        public string Isclear
        {
            get
            {
                return sIsClear;
            }
            set
            {
                sIsClear = value;
            }
        }

        /// <summary>
        /// 设置本参照的标签。
        /// </summary>
        [Category("Appearance"), Description("设置标题"),
        DefaultValue("标　题"),
        Bindable(false)]
        public string Caption
        {
            get
            {
                return this.lblCaption.Text;
            }
            set
            {
                // The tooltip is set from the caption only while it is still empty. So a ToolTips
                // value set earlier is kept, and later caption changes do not replace the first
                // caption's tooltip.
                this.lblCaption.Text = value;
                if (toolTip1.GetToolTip(this) == "")
                {
                    toolTip1.SetToolTip(this, value);
                }
                this.ResizeSelf();
            }
        }

        /// <summary>
        /// 设置本参照的提示。
        /// </summary>
        [Category("Appearance"), Description("提示文本"),
        DefaultValue(""),
        Bindable(false)]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(this);
            }
            set
            {
                toolTip1.SetToolTip(this, value);
            }
        }

        public string ParentCondition
        {
            get { return m_parentCondition; }
            set { m_parentCondition = value; }
        }

        public string ParserParentCondition
        {
            get { return m_parserparentCondition; }
            set { m_parserparentCondition = value; }
        }
        /// <summary>
        /// 控件的值。
        /// </summary>
        public string ControlValue
        {
            get
            {
                // With UseTextValue the raw typed text is the value. Otherwise it is the stored
                // RefID, which is non-empty only after a selection, an explicit assignment or a
                // preload.
                if (UseTextValue)
                {
                    return this.TextBox.Text;
                }
                else
                {
                    return this.m_sRefID;
                }
            }
            set
            {
                // Writes the field directly, so no text-change logic runs here. The text box is
                // written only in text-value mode, and then FireValueControlChanged may look up a
                // display name and notifies listeners.
                m_sRefID = value;
                if (UseTextValue)
                {
                    this.TextBox.Text = value;
                }
                this.FireValueControlChanged();
            }
        }

        bool autoTrim = true;
        /// <summary>
        /// 设置或者获取本参照是否自动修剪显示的文本
        /// </summary>
        public bool AutoTrim
        {
            get { return autoTrim; }
            set { autoTrim = value; }
        }

        frmItemType selectForm;
        /// <summary>
        /// SelectForm的引用。
        /// </summary>
        public frmItemType SelectForm
        {
            get { return selectForm; }
            set { selectForm = value; }
        }
        /// <summary>
        /// 触发值变化事件。
        /// </summary>
        private void FireValueControlChanged()
        {
            // With IsGetNameByID, a non-empty ID is turned into a display name through frmSelect,
            // using this control's template and CustomSQL. An empty ID blanks the text.
            if (IsGetNameByID)
            {
                if (!string.IsNullOrEmpty(m_sRefID))
                {
                    // The ID is saved first because writing txt.Text below runs txt_TextChanged,
                    // which empties m_sRefID. The saved ID is put back after the text is written.
                    string controlValue = this.m_sRefID;
                    frmSelect select = new frmSelect();
                    select.TemplateID = TempalteID;
                    select.CustomSQL = CustomSQL;
                    this.m_sRefName = select.getRefNameByID(controlValue);
                    this.txt.Text = this.m_sRefName;
                    this.m_sRefID = controlValue;
                }
                else
                {
                    this.txt.Text = string.Empty;
                }
            }
            // ControlValueChanged is raised on every ControlValue assignment, even when the value
            // is unchanged. Its argument carries no sender object.
            if (ControlValueChanged != null)
            {
                gerenalEventAgrs args = new gerenalEventAgrs(this.Name, this.GetType().ToString(),
                    "ControlValueChanged", null);
                ControlValueChanged(this, args);

            }
        }

        /// <summary>
        /// 本控件的内容。
        /// </summary>
        [Description("文本内容2"),
        Bindable(false), Category("Appearance"),
        DefaultValue("")]
        public string MyText
        {
            // Read-only access to the stored name. It is not trimmed or formatted and can differ
            // from what the text box shows.
            get
            {
                return m_sRefName;

            }
        }

        //interface
        string m_sRefID = "";


        //参照的ID。
        [DefaultValue("参照的ID"),
        Bindable(false),
        Category("Appearance"),
        Description("设置或者获取本参照的ID")]
        public string RefID
        {
            // A plain store. Unlike ControlValue it raises no event and does not touch the text.
            get { return m_sRefID; }
            set
            {
                m_sRefID = value;
            }
        }
        string m_sRefNo = "";
        //参照的编号。
        [Category("Appearance"),
        DefaultValue("参照的编号"),
        Bindable(false),
        Description("设置或者获取本参照的编号")]
        public string RefNo
        {
            get { return m_sRefNo; }
            set { m_sRefNo = value; }
        }

        /// <summary>
        /// 参照文本框的提示。
        /// </summary>
        [Bindable(false),
        DefaultValue("提示信息"),
        Category("Appearance"),
        Description("设置参照文本框提示信息，显示在文本框中")]
        public string BackText
        {
            // Shows the typed text when there is any. Otherwise it shows the hint label's text, or
            // an empty string when both are blank.
            get
            {
                string t = "";
                if (this.txt.Text == "")
                {
                    if (this.lblBackCap.Text != "")
                    {
                        t = this.lblBackCap.Text;
                    }
                }
                else
                {
                    t = this.txt.Text;
                }
                return t;
            }
            set
            {
                // The hint label is placed inside the text box rather than on the user control.
                // The IndexOf check keeps it from being added twice when BackText is set again.
                this.lblBackCap.Text = value;
                if (this.txt.Controls.IndexOf(this.lblBackCap) == -1)
                {
                    this.txt.Controls.Add(this.lblBackCap);
                }
                SetBackTextLocation();
            }
        }

        /// <summary>
        /// Insets the hint inside the text box. For example, with the designer's 152×14 box the
        /// hint is 146×11 at (4,2). It is called again whenever the box is resized.
        /// </summary>
        private void SetBackTextLocation()
        {
            lblBackCap.Location = new Point(4, 2);
            lblBackCap.Width = this.txt.Width - 6;
            lblBackCap.Height = this.txt.Height - 3;
        }

        string m_sRefName = "";
        /// <summary>
        /// 参照的名称。
        /// </summary>
        [Category("Appearance"),
        Description("设置或者获取本参照的名称"),
        Bindable(false),
        DefaultValue("参照的名称")]
        public string RefName
        {
            // A null name is turned into an empty string and stored, so callers never get null.
            get
            {
                if (m_sRefName == null)
                    m_sRefName = "";
                return m_sRefName;
            }
            set
            {
                // Suppression stops txt_TextChanged from treating this programmatic write as
                // typing, which would clear RefID, RefNo and the selected rows.
                ignoreTextChange = true;
                this.txt.Text = value;
                m_sRefName = value;
                ignoreTextChange = false;
            }
        }

        string m_sTempalteID = "";
        /// <summary>
        /// Changing the template drops the cached ParentCondition, so the next OpenSelectForm
        /// rebuilds it from the GetValue configuration.
        /// </summary>
        public string TempalteID
        {
            get { return m_sTempalteID; }
            set
            {
                m_sTempalteID = value;
                m_parentCondition = string.Empty;
            }
        }

        bool _allowTabKey = true;
        /// <summary>
        /// 本参照是否在无匹配值或者选择完成后自动按一下Tab键
        /// </summary>
        [Bindable(false),
        DefaultValue(true),
        Description("设置或者获取本参照的是否允许在选择完成后自动添加Tab键的操作"),
        Category("Appearance")]
        public bool AllowTabKey
        {
            get
            {
                return _allowTabKey;
            }
            set
            {
                _allowTabKey = value;
            }
        }

        string sPageNumber;
        public string PageNumber
        {
            get { return sPageNumber; }
            set { sPageNumber = value; }
        }


        /// <summary>
        /// 得到 参照控件的文本框（只读）
        /// </summary>
        public System.Windows.Forms.TextBox TextBox
        {
            get { return this.txt; }
        }

        private string strInincludedSQL = "";

        /// <summary>
        /// 只接收已有的记录，而对非已有记录视为非法记录。
        /// </summary>
        public string InincludedSQL
        {
            get { return strInincludedSQL; }
            set { strInincludedSQL = value; }
        }
        bool _bAutoCaptionWidth = false;
        /// <summary>
        /// 是否根据ControlSetting.XML中CaptionWidth的设置自动调整宽度。
        /// </summary>
        public bool AutoCaptionWidth
        {
            get { return _bAutoCaptionWidth; }
            set { _bAutoCaptionWidth = value; }
        }
        /// <summary>
        /// Upper limit for TextMaxLen.
        /// </summary>
        int _iMaxLen = 256;
        /// <summary>
        /// 参照控件文本框中允许显示文本的最大长度。
        /// </summary>
        public string TextMaxLen
        {
            get { return txt.MaxLength.ToString(); }
            // Text that is not a number, or any value outside 1..256, falls back to 256. For
            // example, "50" gives 50, while "0", "1000" and "abc" give 256.
            set
            {
                int iValue;
                try { iValue = Convert.ToInt32(value); }
                catch { iValue = 0; }
                if (iValue <= 0 || iValue > _iMaxLen)
                {
                    txt.MaxLength = _iMaxLen;
                    return;
                }
                else
                {
                    txt.MaxLength = iValue;
                }
            }
        }
        /// <summary>
        /// SelectForm面板是否可见。
        /// </summary>
        private bool _selectedPanelVisible = false;
        public bool SelectedPanelVisible
        {
            get { return _selectedPanelVisible; }
            set { _selectedPanelVisible = value; }
        }
        private int _selectFormWidth = 640;
        /// <summary>
        /// SelectForm宽度。
        /// </summary>
        public int SelectFormWidth
        {
            get { return _selectFormWidth; }
            set { _selectFormWidth = value; }
        }
        private int _selectFormHeight = 480;
        /// <summary>
        /// SelectForm高度。
        /// </summary>
        public int SelectFormHeight
        {
            get { return _selectFormHeight; }
            set { _selectFormHeight = value; }
        }
        private int _selectedPanelHeight = 100;
        /// <summary>
        /// SelectedPanel的高度。
        /// </summary>
        public int SelectedPanelHeight
        {
            get { return _selectedPanelHeight; }
            set { _selectedPanelHeight = value; }
        }

        private bool _allowExclude = false;
        /// <summary>
        /// 是否允许排除选择项
        /// </summary>
        public bool AllowExclude
        {
            get { return _allowExclude; }
            set { _allowExclude = value; }
        }
        private bool _isExclude = false;
        /// <summary>
        /// 是否排除选择
        /// </summary>
        public bool IsExclude
        {
            get { return _isExclude; }
            set { _isExclude = value; }
        }

        string customSQL = "";
        /// <summary>
        /// 自定义导航行显示的SQL
        /// </summary>
        public string CustomSQL
        {
            get { return customSQL; }
            set { customSQL = value; }
        }

        /// <summary>
        /// The rows picked in the selection form, with RefID, RefName, RefNo and IsExclude columns.
        /// OpenSelectForm hands the form a copy. GetXMLEx replaces this after an OK. Manual edits
        /// and the clear button set it to null.
        /// </summary>
        DataSet dsSelected = null;

        /// <summary>
        /// 已经选择的行。
        ///  dataSet.Tables[0].Columns.Add("RefID");
        ///  dataSet.Tables[0].Columns.Add("RefName");
        ///  dataSet.Tables[0].Columns.Add("RefNo");
        ///  dataSet.Tables[0].Columns.Add("IsExclude");
        /// </summary>
        public DataSet SelectedDataSet
        {
            get { return dsSelected; }
            set { dsSelected = value; }
        }

        /// <summary>
        /// int.MaxValue means there is no practical limit. It is passed to the selection form
        /// unchanged.
        /// </summary>
        int maxSelectCount = int.MaxValue;
        /// <summary>
        /// 允许最大选择行数。
        /// </summary>
        public int MaxSelectCount
        {
            get { return maxSelectCount; }
            set { maxSelectCount = value; }
        }

        /// <summary>
        /// When false, OnPaint draws the hint text in red to mark the field as required.
        /// </summary>
        bool _allowNull;
        /// <summary>
        /// 允许为空
        /// </summary>
        public bool AllowNull
        {
            get { return _allowNull; }
            set { _allowNull = value; }
        }

        bool _isGetNameByID = false;
        /// <summary>
        /// 是否根据参数值取出显示名称
        /// </summary>
        public bool IsGetNameByID
        {
            get { return _isGetNameByID; }
            set { _isGetNameByID = value; }
        }
        bool _isShowType = false;
        /// <summary>
        /// 是否显示类型
        /// </summary>
        public bool IsShowType
        {
            get { return _isShowType; }
            set { _isShowType = value; }
        }

        /// <summary>
        /// Null or empty means InitControlValue does nothing.
        /// </summary>
        string strInitControlValueSQL = null;
        /// <summary>
        /// 控件初始化Sql:将运算符放到字段值前
        /// </summary>
        public string InitControlValueSQL
        {
            get { return strInitControlValueSQL; }
            set { strInitControlValueSQL = value; }
        }
        bool _AlwaysShowSelForm = false;
        /// <summary>
        /// 是否总是显示查询窗口
        /// </summary>
        public bool AlwaysShowSelForm
        {
            get { return _AlwaysShowSelForm; }
            set { _AlwaysShowSelForm = value; }
        }

        /// <summary>
        /// Kept as text and compared case-insensitively with Boolean.TrueString in txt_Leave, so
        /// "TRUE" and "true" both turn on clearing.
        /// </summary>
        string _ClearTextWhenLeave = "true";
        /// <summary>
        /// 退出时清除文本
        /// </summary>
        public string ClearTextWhenLeave
        {
            get { return _ClearTextWhenLeave; }
            set { _ClearTextWhenLeave = value; }
        }
        #endregion


        /// <summary>
        /// 格式化文本。
        /// </summary>
        private void FormatText()
        {
            
            // Without a FormatType, typed text is left as is. The type name is matched
            // case-insensitively, and unknown types do nothing.
            if (FormatType == null)
                return;
            switch (FormatType.ToLower())
            {
                case "datetime":
                    DateTime dt;
                    // Text that does not parse is kept unchanged because the exception is
                    // swallowed. Writing txt.Text here runs txt_TextChanged again.
                    try
                    {
                        dt = Convert.ToDateTime(this.txt.Text);
                        this.txt.Text = dt.ToString(SysPara.FormatDateTime());
                    }
                    catch { }
                    break;
                case "date":
                    DateTime oDate;
                    try
                    {
                        oDate = Convert.ToDateTime(this.txt.Text);
                        this.txt.Text = oDate.ToString(SysPara.FormatDate());
                    }
                    catch { }
                    break;
                case "decimal":
                    decimal decimalValue;
                    try
                    {
                        decimalValue = Convert.ToDecimal(this.txt.Text);
                        // The display pattern comes from Tools.GetFormatText applied to the Format
                        // property, which InitControl can set from an attribute or a child
                        // element.
                        this.txt.Text = decimalValue.ToString(UFIDA.Retail.Common.Tools.GetFormatText(this.Format));
                    }
                    catch { }
                    break;
                default:
                    break;
            }
        }
 
        private void txt_KeyDown(object sender, KeyEventArgs e)
        {
            // Keys with these four KeyValue codes are marked handled and never reach the Enter
            // logic or the control's KeyDown.
            if ((e.KeyValue == 55) || (e.KeyValue == 188) || (e.KeyValue == 190) || (e.KeyValue == 222))
            {
                e.Handled = true;
                return;
            }
            if (e.KeyCode == Keys.Return)
            {
                // Enter with a value already chosen only moves focus. Shift+Enter sends Shift+Tab
                // because "+" is the Shift prefix in SendKeys.
                if (m_sRefID != null && m_sRefID != "")
                {
                    if (_allowTabKey)
                    {
                        // Flush processes pending messages first. Activating the owning form
                        // directs the queued Tab to the form that holds this control.
                        SendKeys.Flush();
                        if (this.FindForm() != null)
                        {
                            this.FindForm().Activate();
                        }
                        SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                    }
                }
                else
                {
                    // A read-only box never opens the selection form from Enter.
                    if (txt.ReadOnly)
                        return;

                    // While this is true, txt_Leave skips its automatic lookup. So a Leave raised
                    // during this Enter-driven lookup or the following Tab does not start a second
                    // one.
                    isKeyDown = true;
                    bool flag = GetXMLEx(0, e);
                    isKeyDown = false;
                    if (flag)
                    {
                        if (_allowTabKey)
                        {
                            isKeyDown = true;
                            SendKeys.Flush();
                            if (this.FindForm() != null)
                            {
                                this.FindForm().Activate();
                            }
                            SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                            isKeyDown = false;
                        }
                        else
                        {
                            // With tabbing disabled, focus returns to the text box after a
                            // successful selection so the user can keep working in the field.
                            txt.Focus();
                        }
                        return;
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
        /// RefName's setter blanks the text under suppression. SelectedDataSet, the hint and
        /// ParentCondition are left as they are.
        /// </summary>
        public void Clear()
        {
            this.RefID = string.Empty;
            this.RefNo = string.Empty;
            this.RefName = string.Empty;
        }

        /// <summary>
        /// Clearing ParentCondition makes the next OpenSelectForm rebuild it from the GetValue
        /// configuration, so filters pick up current values of other controls.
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
        
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // EnableControl returns "True" only when the box is editable, so editable captions are
            // dark blue and locked ones black.
            if(this.EnableControl == "True")
                lblCaption.ForeColor = Color.DarkBlue;
            else
                lblCaption.ForeColor = Color.Black;
            // Draws the underline one pixel below the text box, from its left edge to the
            // control's right edge, which runs under the buttons too.
            if(this.ShowLine)
                e.Graphics.DrawLine(new Pen(SystemColors.ControlText),txt.Location.X,txt.Height + 1,this.Width,txt.Height + 1);
            if (AllowNull == false)
                this.lblBackCap.ForeColor = Color.Red;
            // Yellow marks an excluded selection and overrides the normal focus or non-focus
            // background.
            if (IsExclude)
            {
                this.txt.BackColor = Color.Yellow;
            }
            else
            {
                if (txt.Focused)
                {
                    this.txt.BackColor = SystemColors.Window;
                }
                else
                {
                    this.txt.BackColor = BackColor;
                }
            }
            
        }

        /// <summary>
        /// Also wired to the hint label's DoubleClick, so double-clicking the hint behaves the
        /// same. It runs a lookup only for an editable box with no chosen ID, and never forces the
        /// form to show.
        /// </summary>
        private void txt_DoubleClick(object sender, EventArgs e)
        {
            if (txt.ReadOnly)
                return;

            if (m_sRefID == null || m_sRefID == "")
            {
                if (this.GetXMLEx(0, e))
                {
                    if (AllowTabKey)
                    {
                        SendKeys.Flush();
                        if (this.FindForm()!=null)
                        {
                            this.FindForm().Activate();
                        }
                        SendKeys.Send("{Tab}");
                    }
                }
            }
        }
        /// <summary>
        /// Set by txt_KeyDown around its lookup and Tab so that txt_Leave does not start an extra
        /// lookup of its own.
        /// </summary>
        bool isKeyDown = false;
        private void txt_Leave(object sender, EventArgs e)
        {
            if (IsExclude)
            {
                this.txt.BackColor = Color.Yellow;
            }
            else
            {
                this.txt.BackColor = this.BackColor;
            }
            // Assigned on the user control itself, while txt_Enter sets the text box's ImeMode.
            ImeMode = ImeMode.NoControl;
            
            // The automatic lookup needs all of these: non-blank text, the option enabled, no
            // Enter-driven lookup in progress, no chosen ID yet, and an editable box.
            if (TextBox.Text.Trim() != string.Empty && FillControlOnTextLeave == true && !isKeyDown)
            {
                if (m_sRefID == null || m_sRefID == "")
                {
                    if (txt.Text.Trim().Length > 0 && this.EnableControl.Trim().ToUpper()=="TRUE")
                    {
                        textLeaving = true;
                        bool flag = this.GetXMLEx(0, e);
                        textLeaving = false;
                        // A lookup that was cancelled or refused can clear the unmatched text,
                        // depending on ClearTextWhenLeave.
                        if (!flag && ClearTextWhenLeave.ToLower() == Boolean.TrueString.ToLower())
                        {
                            ClearText();
                        }
                    }
                }
            }
            // TextLeave is raised on every leave, whether or not a lookup ran. The original sender
            // is passed in the event arguments.
            if (TextLeave != null)
            {
                TextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", sender));
            }
        }

        /// <summary>
        /// 清除控件的显示文本
        /// </summary>
        void ClearText()
        {
            // Suppression is off, so blanking the text runs txt_TextChanged in full: it marks the
            // form changed and empties RefName, RefNo, RefID and the selected rows.
            this.ignoreTextChange = false;
            txt.Text = "";
            this.ignoreTextChange = false;
        }

        /// <summary>
        /// 屏蔽特殊字符的输入。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_KeyPress(object sender, KeyPressEventArgs e)
        {
            // These five characters are dropped at key press and never reach the text by typing.
            if (e.KeyChar == '&' || e.KeyChar == '<' || e.KeyChar == '>' || e.KeyChar == '"' || e.KeyChar == '\'')
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// 获取条件表达式
        /// </summary>
        /// <param name="strConditionName"></param>
        /// <param name="ErrDesc"></param>
        /// <returns></returns>
        private string GetConditionExpress(string strConditionName, ref string ErrDesc)
        {
            // Empty when GetValue was not configured or has no children. ErrDesc is filled only by
            // GetSingleExpress when a required source value is missing or fails its check.
            if (m_oGetValueElement == null)
                return "";
            if (m_oGetValueElement.ChildNodes.Count < 1)
                return "";

            // Reads a single child with the requested name, so at most one expression is produced
            // per condition name.
            XmlElement element = m_oGetValueElement.SelectSingleNode(strConditionName) as XmlElement;
            string strConditionExpress = "";
            if (element != null)
            {
                string sControlName = element.GetAttribute("Name");
                string sPropertyName = element.GetAttribute("Property");
                string sExpress = element.GetAttribute("Express");
                // The 判断语句 attribute holds the error text to show, 判断 turns the check on, and
                // 判断表达式 holds a boolean expression to evaluate.
                string sJudgeDesc = element.GetAttribute("判断语句");
                string sJudge = element.GetAttribute("判断");
                string sJudgeExpress = Tools.GetStringAttribute(element, "判断表达式");

                string strExpress = GetSingleExpress(sControlName, sPropertyName, sExpress, sJudgeDesc, sJudgeExpress, sJudge, ref ErrDesc);
                if (ErrDesc != "")
                    return "";
                if (strExpress != "")
                    strConditionExpress += " And " + strExpress;
            }

            // Drops the first four characters of the joined text, " And", and keeps the rest. For
            // example, " And a = 1" becomes " a = 1".
            if (strConditionExpress != "")
                return strConditionExpress.Substring(4);
            else
                return "";
        }

        /// <summary>
        /// Reads a property of another control on the parent form and puts it into an expression. A
        /// missing control name, or a control that cannot be found, gives an empty result and no
        /// error.
        /// </summary>
        private string GetSingleExpress(string controlName, string propertyName, string express, string JudgeDesc,string JudgeExpress, string sJudge, ref string ErrDesc)
        {
            if (controlName == "")
                return "";

            if (propertyName == "")
                propertyName = "ControlValue";

            Control currentControl = FindControl(controlName);
            if (currentControl == null)
                return "";

            // Reads the property by reflection and converts it to text. ControlValue is used when
            // no property name is configured.
            string current = currentControl.GetType().InvokeMember(propertyName, BindingFlags.GetProperty, null, currentControl, null).ToString();

            // "是", "T" or "1" makes the source value required. An empty value, or a judge
            // expression that evaluates to false, puts the configured message into ErrDesc.
            if (sJudge == "是" | sJudge == "T" | sJudge == "1")
            {
                if (current == "")
                {
                    ErrDesc = JudgeDesc;
                    return "";
                }
                else if (JudgeExpress != "")
                {
                    // The literal text "ControlValue" in the judge expression is replaced by the
                    // current value before Tools.NavigateExpress evaluates it. The result must
                    // convert to the text of a bool.
                    JudgeExpress = JudgeExpress.Replace("ControlValue",current);
                    bool isTrue = bool.Parse(Tools.NavigateExpress(JudgeExpress).ToString());
                    if (!isTrue)
                    {
                        ErrDesc = JudgeDesc;
                        return "";
                    }
                }
            }
            if (express == "")
                return "";
            else
                return express.Replace("#ConstValue#", current);
        }

        /// <summary>
        /// Searches the parent form's direct children and one level inside each Panel. Controls
        /// inside other containers, or nested deeper, are not found, and the caller then skips the
        /// condition.
        /// </summary>
        private Control FindControl(string controlName)
        {
            foreach (Control c1 in this.ParentForm.Controls)
            {
                if (c1.Name == controlName)
                    return c1;
                else if (c1 is Panel)
                {
                    foreach (Control c2 in c1.Controls)
                    {
                        if (c2.Name == controlName)
                            return c2;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// 取XML文件,若不存在,则打开查询界面
        /// </summary>
        /// <param name="nMustShowForm">是否强制显示选择窗口</param>
        /// <returns></returns>
        private bool GetXMLEx(int nMustShowForm, EventArgs e)
        {
            // A null form means SelectFormOpenning cancelled or a condition error was already
            // shown. Nothing changes in either case.
            frmItemType frmItemTypeEx = OpenSelectForm(nMustShowForm);
            if (frmItemTypeEx == null)
                return false;

            // When the form does not return OK, it is disposed and the text is selected so the
            // user can retype at once.
            if (frmItemTypeEx.DialogResult != System.Windows.Forms.DialogResult.OK)
            {
                frmItemTypeEx.Dispose();
                this.SelectAll();
                return false;
            }
            // The same argument object is used for both fill events. It carries the form's
            // ResultXml.
            gerenalEventAgrs argsFillControl = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", e);
            argsFillControl.Xml = frmItemTypeEx.ResultXml;
            if (frmItemTypeEx.RefName.Length >= 40 && AutoTrim)
            {
                txt.Text = frmItemTypeEx.RefName.Substring(0, 40) + "....";
            }
            else
            { txt.Text = frmItemTypeEx.RefName; }
            this.RefName = frmItemTypeEx.RefName;
            this.RefNo = frmItemTypeEx.RefNo;
            // RefID and SelectedDataSet are set after the text because the unsuppressed text write
            // above runs txt_TextChanged, which empties both.
            this.RefID = frmItemTypeEx.RefID;
            this.SetExcludeStatus();
            this.SelectedDataSet = frmItemTypeEx.SelectedDataSet;

            // AutoFillControl is raised before FillControl, and EventsName is renamed between the
            // two so each handler can tell which event it got.
            if (AutoFillControl != null)
            {
                argsFillControl.EventsName = "AutoFillControl";
                AutoFillControl(this, argsFillControl);
            }
            if (FillControl != null)
            {
                argsFillControl.EventsName = "FillControl";
                FillControl(this, argsFillControl);
            }
            // The form is disposed only after both handlers have run, so the values copied from it
            // earlier stay valid in this control.
            frmItemTypeEx.Dispose();

            return true;
        }

        /// <summary>
        /// 设置排除项的颜色。
        /// </summary>
        private void SetExcludeStatus()
        {
            // A selection marked as excluded is shown on yellow. Anything else is set to plain
            // white.
            if (!this.IsExclude)
            {
                this.TextBox.BackColor = Color.White;
                return;
            }
            this.TextBox.BackColor = Color.Yellow;
        }
        /// <summary>
        /// 打开编辑列表窗口。
        /// </summary>
        /// <returns></returns>
        public frmItemType GetSelectFrom()
        {
            // Builds a form that is forced to show and returns it. Unlike GetXMLEx, nothing is
            // copied back from its result.
            return OpenSelectForm(1);
        }
        /// <summary>
        /// 打开编辑列表窗口。
        /// </summary>
        /// <param name="nMustShowForm">是否强制显示查询窗口</param>
        /// <returns></returns>
        private frmItemType OpenSelectForm(int nMustShowForm)
        {


            // A handler can set Cancel to stop the form from opening. The caller then gets null.
            if (SelectFormOpenning != null)
            {
                gerenalEventAgrs args = new gerenalEventAgrs(this.Name, this.GetType().Name, "SelectFormOpenning", null);
                SelectFormOpenning(this, args);
                if (args.Cancel == true)//取消打开选择框
                    return null;
            }


            string ErrDesc = "";
            // Conditions are built only while the cached value is empty, so a ParentCondition set
            // from outside or from configuration is used as given.
            if (ParentCondition == string.Empty)
            {
                ParentCondition = GetConditionExpress("Condition", ref ErrDesc);
            }
            if (ErrDesc != "")
            {
                RetailMessageBox.ShowError(ErrDesc);
                return null;
            }

            ErrDesc = "";
            if (ParserParentCondition == string.Empty)
            {
                ParserParentCondition = GetConditionExpress("ParserCondition", ref ErrDesc);
            }
            if (ErrDesc != "")
            {
                RetailMessageBox.ShowError(ErrDesc);
                return null;
            }

            // Typed text is used as the search name unless it is longer than four characters and
            // ends in "....". For example, "abc" becomes the RefName, while "Big Store...." keeps
            // the stored name.
            if (txt.Text.Length > 4)
            {
                if (txt.Text.Substring(txt.Text.Length - 4, 4) != "....")
                {
                    RefName = txt.Text;
                }
            }
            else
            {
                RefName = txt.Text;
            }



            selectForm = new frmItemType();
            // The form's close events are passed on through this control's SelectFormClosing and
            // SelectFormClosed.
            selectForm.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.selectForm_FormClosed);
            selectForm.FormClosing += new FormClosingEventHandler(selectForm_FormClosing);
            selectForm.TemplateID = TempalteID;
            selectForm.Width = SelectFormWidth;
            selectForm.Height = SelectFormHeight;
            selectForm.SelectedPanelHeight = SelectedPanelHeight;
            selectForm.AllowExclude = AllowExclude;
            // The form gets a copy, so changes made in a cancelled form never reach this control's
            // rows.
            if (SelectedDataSet != null)
            {
                selectForm.SelectedDataSet = SelectedDataSet.Copy();
            }
            else
                selectForm.SelectedDataSet = null;

            selectForm.MaxSelectCount = MaxSelectCount;
            selectForm.CustomSQL = CustomSQL;
            selectForm.MustShowForm = nMustShowForm == 1 ? true : false;
            selectForm.AlwaysShowSelForm = this.AlwaysShowSelForm;
            selectForm.CustomDataGridDoubleClick = this.CustomDataGridDoubleClick;
            // An empty parent condition becomes " 1=1 ", which matches every row.
            selectForm.ParentCondition = (ParentCondition == string.Empty) ? " 1=1 " : ParentCondition;
            selectForm.ParserParentCondition = ParserParentCondition;
            selectForm.TemplateID = TempalteID;
            selectForm.OwnerForm = this.FindForm();
            // GetXMLEx reads DialogResult right after this returns, so the form's result must be
            // settled by the time Init finishes.
            selectForm.Init();

            return selectForm;
        }

        private void selectForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SelectFormClosed != null)
            {
                gerenalEventAgrs args = new gerenalEventAgrs(this.Name,
                this.GetType().Name, "SelectFormClosed", null);
                SelectFormClosed(this, args);
            }
        }

        private void selectForm_DataGridDoubleClicked(object sender, gerenalEventAgrs e)
        {
            if (DataGridDoubleClicked != null)
                DataGridDoubleClicked(this, new gerenalEventAgrs(this.Name
                , this.GetType().ToString(), "DataGridDoubleClicked", sender));
        }

        /// <summary>
        /// Passes the change to ControlHelper.SetEditFormChanged, which handles the form that holds
        /// this control.
        /// </summary>
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }

        private void txt_TextChanged(object sender, EventArgs e)
        {
            // The hint is shown only while the box is empty. Formatting runs before the
            // suppression check, so programmatic writes are formatted too.
            this.lblBackCap.Visible = this.txt.Text == string.Empty;
            FormatText();
            if (ignoreTextChange)
                return;
            ParentFormChangeCondition();
            // Typing after a selection always drops RefID and the selected rows. Enter or leaving
            // the box then starts a new lookup instead of keeping the old match.
            if (txt.Text == string.Empty)
            {
                this.RefName = string.Empty;
                this.RefNo = string.Empty;
            }
            m_sRefID = "";
            SelectedDataSet = null;
        }

        private void RefControl_Resize(object sender, EventArgs e)
        {
            ResizeSelf();
        }

        private void ResizeSelf()
        {
            // Without icons, ControlResizer lays out the caption and text box. The hint is then
            // placed again because the box's width may have changed.
            if (!this.ShowIcon)
            {
                ControlResizer.Resize(this, this.lblCaption, this.txt, this.AutoCaptionWidth);
                SetBackTextLocation();
                return;
            }
            ControlResizer.SetCaptionWidth(this, this.lblCaption, this.AutoCaptionWidth);
            this.lblCaption.Top = 0;
            this.lblCaption.Left = 0;
            this.btnSelect.Top = 0;
            // Buttons are right-aligned and the text box fills the space between them and the
            // caption. For example, with a width of 292, a caption of 60 and buttons of 21 each,
            // select sits at 250, clear at 271, and the box is 190 wide.
            this.btnSelect.Left = this.Width - this.btnSelect.Width - this.btnClear.Width;
            this.btnClear.Top = 0;
            this.btnClear.Left = this.Width - this.btnClear.Width;
            this.txt.Top = 0;
            this.txt.Left = this.lblCaption.Width;
            this.txt.Width = this.Width - this.lblCaption.Width - this.btnSelect.Width - this.btnClear.Width;
            this.txt.Height = ApplicationConstraints.DetailSubControlHeight;
        }


        /// <summary>
        /// Always forces the selection form to show. After a successful pick it tabs onward if
        /// allowed. In every other case focus goes back to the text box.
        /// </summary>
        private void btnSelect_Click(object sender, EventArgs e)
        {
            if (GetXMLEx(1, e))
            {
                if (_allowTabKey)
                {
                    SendKeys.Flush();
                    if (this.FindForm() != null)
                    {
                        this.FindForm().Activate();
                    }
                    SendKeys.Send("{Tab}");
                    return;
                }
            }
            txt.Focus();
        }

        #region IFocusable 成员
        //interface
        private void lblBackCap_GotFocus(object sender, EventArgs e)
        {
            // Also wired to the hint's Click, so clicking the hint sends the caret to the text box
            // underneath it.
            txt.Focus();
        }

        /// <summary>
        /// Hides the inherited Focus and returns nothing. It puts focus straight into the text box.
        /// </summary>
        public void Focus()
        {
            this.txt.Focus();
        }

        #endregion
        public void InitControl(XmlNode configNode)
        {
            // A node that is not an element becomes null and is ignored by the element overload.
            // For an element, InitControlValue runs twice: once at the end of that overload and
            // again here.
            InitControl((configNode as XmlElement));
            InitControlValue();
            
        }

        public void InitControl(XmlElement configNode)
        {
            if (configNode == null)
            {
                return;
            }

            string type = configNode.GetAttribute("Type");
            // A "SQL" type only sets CustomSQL from the Value attribute. It returns before the
            // other settings are read and before InitControlValue runs.
            if (type.ToUpper() == "SQL")
            {
                CustomSQL = configNode.GetAttribute("Value");
                return;
            }
            #region process Format
            if (configNode.Attributes["Format"] != null)
            {
                Format = configNode.Attributes["Format"].Value;
            }
            #endregion
            #region process TextMaxLen
            if (configNode.Attributes["TextMaxLen"] != null)
            {
                TextMaxLen = configNode.Attributes["TextMaxLen"].Value;
            }
            #endregion
            // Every child must be an element, because the loop casts each node to XmlElement.
            // Child elements override the Format and TextMaxLen attributes read above.
            foreach (XmlElement node in configNode.ChildNodes)
            {
                switch (node.Name)
                {
                    case "ShowIcon":
                        string sIconVisibleValue = node.GetAttribute("Value");

                        // Hides the buttons directly without changing ShowIcon. ResizeSelf
                        // therefore keeps the manual layout with zero-width buttons.
                        if (sIconVisibleValue != null && sIconVisibleValue.ToUpper().Equals("FALSE"))
                        {
                            this.btnSelect.Width = 0;
                            this.btnSelect.Visible = false;
                            this.btnClear.Width = 0;
                            this.btnClear.Visible = false;
                        }
                        break;
                    case "Template":
                        // Setting the template clears ParentCondition, so a ParentCondition
                        // element placed before Template is lost.
                        this.TempalteID = node.GetAttribute("Value");
                        break;
                    case "PageNumber":
 
                        this.PageNumber = Tools.GetControlInitValue(node);
                        break;
                    case "RefName":
                        this.RefName = Tools.GetControlInitValue(node);
                        break;
                    case "RefNo":
                        this.RefNo = Tools.GetControlInitValue(node);
                        break;
                    case "RefID":
                        this.RefID = Tools.GetControlInitValue(node);
                        break;
                    case "ParentCondition":
                        this.ParentCondition = Tools.GetControlInitValue(node);
                        break;
                    case "GetValue":
                        m_oGetValueElement = node;
                        break;
                    case "FocusOnFilter":
                        // Boolean and integer settings go through Convert with no error handling
                        // here, so a bad value throws out of InitControl.
                        FocusOnFilter = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "FormatType":
                        FormatType = Tools.GetControlInitValue(node);
                        break;
                    case "Format":
                        this.Format = Tools.GetControlInitValue(node);
                        break;
                    case "AutoCaptionWidth":
                        AutoCaptionWidth = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "UseTextValue":
                        UseTextValue = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "TextMaxLen":
                        this.TextMaxLen = Tools.GetControlInitValue(node);
                        break;
                    case "CustomDataGridDoubleClick":
                        CustomDataGridDoubleClick = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "SelectFormWidth":
                        SelectFormWidth = Convert.ToInt32(Tools.GetControlInitValue(node));
                        break;
                    case "SelectFormHeight":
                        SelectFormHeight = Convert.ToInt32(Tools.GetControlInitValue(node));
                        break;
                    case "SelectedPanelHeight":
                        SelectedPanelHeight = Convert.ToInt32(Tools.GetControlInitValue(node));
                        break;
                    case "AllowExclude":
                        AllowExclude = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "SelectedPanelVisible":
                        SelectedPanelVisible = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "CustomSQL":
                        CustomSQL = Tools.GetControlInitValue(node);
                        break;
                    case "MaxSelectCount":
                        MaxSelectCount = Convert.ToInt32(Tools.GetControlInitValue(node));
                        break;
                    case "AutoTrim":
                        AutoTrim = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "FillControlOnTextLeave":
                        FillControlOnTextLeave = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "AllowNull":
                        AllowNull = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "IsGetNameByID":
                        IsGetNameByID = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        break;
                    case "IsShowType":
                        IsShowType = Convert.ToBoolean(Tools.GetControlInitValue(node));
                        // An 800×600 form size is used only when those size elements are absent
                        // from the configuration. A size element that appears later in the file
                        // still overrides it.
                        if (configNode.SelectSingleNode("SelectFormWidth") == null)
                            SelectFormWidth = 800;
                        if (configNode.SelectSingleNode("SelectFormHeight") == null)
                            SelectFormHeight = 600;
                        break;
                    case "InitControlValue":
                        this.InitControlValueSQL = Tools.GetControlInitValue(node);
                        break;
                    case "CustomEnableControl":
                        string eValue = node.GetAttribute("Value");
                        string eName = node.GetAttribute("Name");
                        string eType = node.GetAttribute("Type");
                        bool eControlTag = true;
                        // SysPara enables the control when the named parameter equals Value,
                        // ignoring case. An empty Value, or an unknown type, leaves the control
                        // enabled. SysParaLogic uses the result of SysPara.ExecuteParamLogic.
                        switch (eType)
                        {
                            case "SysPara":
                                if (eValue != null && eValue.Length > 0)
                                {
                                    if (Tools.GetStringSysPara(eName).ToLower() == eValue.ToLower())
                                        eControlTag = true;
                                    else
                                        eControlTag = false;
                                }
                                break;
                            case "SysParaLogic":
                                if (SysPara.ExecuteParamLogic(eName))
                                    eControlTag = true;
                                else
                                    eControlTag = false;
                                break;
                        }
                        EnableControl = eControlTag.ToString();                        
                        break;
                }
            }
            // Runs the optional preload SQL after every setting, including the template it depends
            // on, has been read.
            InitControlValue();
        }
        public void SetFocus()
        {
            this.txt.Focus();
        }

        private void txt_Enter(object sender, EventArgs e)
        {
            // The text box's ImeMode is set on entry. The background changes only when the box is
            // editable.
            this.txt.ImeMode = ImeMode.KatakanaHalf;
            if (!this.txt.ReadOnly)
            {

                if (IsExclude)
                {
                    this.txt.BackColor = Color.Yellow;
                }
                else
                {
                    this.txt.BackColor = SystemColors.Window;
                }
            }
        }

        #region IQueryControl 成员

        /// <summary>
        /// Separator for QueryValue. For example, ID 7, name "Shop" and number "S7" are saved as
        /// "7{##}Shop{##}S7".
        /// </summary>
        string splitter = "{##}";
        /// <summary>
        /// 获取控件值。
        /// </summary>
        public string QueryValue
        {
            get
            {
                return this.RefID + splitter + this.RefName + splitter + this.RefNo;
            }
            set
            {
                // Empty parts are dropped while splitting, so any blank field gives fewer than
                // three parts. The saved value is then ignored and the current values stay.
                string[] arrayValue = value.Split(new string[] { splitter }, StringSplitOptions.RemoveEmptyEntries);
                if (arrayValue.Length != 3)
                {
                    return;
                }
                this.RefID = arrayValue[0];
                this.RefName = arrayValue[1];
                this.RefNo = arrayValue[2];
            }
        }

        #endregion

        #region IResizableControl 成员

        /// <summary>
        /// How many layout columns the control spans. The host reads it through IResizableControl,
        /// and it defaults to 1.
        /// </summary>
        private int conSpan = 1;
        public int ColSpan
        {
            get
            {
                return this.conSpan;
            }
            set
            {
                this.conSpan = value;
            }
        }

        #endregion

        private void btnClear_Click(object sender, EventArgs e)
        {
            // The selection is cleared first. Blanking the text then runs the full text-change
            // logic, and the stored values are reset explicitly before ContentClear is raised with
            // the button as sender.
            SelectedDataSet = null;
            TextBox.Text = string.Empty;
            RefID = string.Empty;
            RefName = string.Empty;
            RefNo = string.Empty;

            if (ContentClear != null)
            {
                ContentClear(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "ContentClear", sender));
            }
        }

        /// <summary>
        /// 初始化控件的值
        /// </summary>
        public void InitControlValue()
        {
            if (!string.IsNullOrEmpty(InitControlValueSQL))
            {
                try
                {
                    // Runs the preload query on the "SysConn" connection. No table or no rows
                    // means nothing changes and no events fire.
                    DataTable dataTable = SqlAccess.ExecuteDataTable(SysPara.GetSysPara("SysConn").ToString(), InitControlValueSQL);
                    if (dataTable == null || dataTable.Rows.Count == 0)
                        return;
                    XmlDocument doc = new XmlDocument();
                    // Loads the template XML from the data path and applies the resource file for
                    // the current UI culture before adding the query's columns.
                    string XmlPath = SysPara.GetSysPara("DataPath") + "\\xml\\Refer\\" + TempalteID + ".xml";
                    doc.Load(XmlPath);
                    Tools.ApplyXmlResource(doc,Tools.GetResFile(XmlPath , new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                    foreach (DataColumn column in dataTable.Columns)
                    {
                        // Appends one element per column, holding the first row's value. A column
                        // name that is not a valid XML name makes CreateElement throw, and the
                        // catch below logs it.
                        XmlElement xmlElement = doc.CreateElement(column.ColumnName);
                        xmlElement.InnerText = dataTable.Rows[0][column.ColumnName].ToString();
                        doc.DocumentElement.AppendChild(xmlElement);
                    }
                    // The stored values change only when all three columns RefID, RefNo and
                    // RefName are present. The fill events fire either way.
                    if (dataTable.Columns.Contains("RefID") && dataTable.Columns.Contains("RefNo") && dataTable.Columns.Contains("RefName"))
                    {
                        this.RefID = Tools.GetStringColumnValue(dataTable.Rows[0]["RefID"]);
                        this.RefNo = Tools.GetStringColumnValue(dataTable.Rows[0]["RefNo"]);
                        this.RefName = Tools.GetStringColumnValue(dataTable.Rows[0]["RefName"]);
                    }

                    gerenalEventAgrs argsFillControl = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", this);
                    argsFillControl.Xml = doc.OuterXml;
                    if (AutoFillControl != null)
                    {
                        argsFillControl.EventsName = "AutoFillControl";
                        AutoFillControl(this, argsFillControl);
                    }
                    if (FillControl != null)
                    {
                        argsFillControl.EventsName = "FillControl";
                        FillControl(this, argsFillControl);
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine("UFIDA.Retail.Components.InitControlValue:" + ex.Message);
                }
            }
        }

        /// <summary>
        /// Passes the form's own FormClosingEventArgs through, so a subscriber that sets Cancel
        /// keeps the selection form open.
        /// </summary>
        public void selectForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (SelectFormClosing != null)
            {
                SelectFormClosing(this, e);
            }
        }

        /// <summary>
        /// 自定义额外的多语言文本。
        /// </summary>
        private void CustomApplyUIText()
        {

        }
        /// <summary>
        /// 多语言。
        /// </summary>
        private void ApplyUIText()
        {
            // Replaces the designer's placeholder caption with the resource text. A later Caption
            // assignment overrides it again.
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_RefControl_lblCaption_Text;
        }

        #region 组件设计器生成的代码

        protected override void Dispose(bool disposing)
        {
            // components owns toolTip1, so disposing it also releases the tooltip.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The hint label is not added to the user control here. The BackText setter places it
        /// inside the text box.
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
            this.btnSelect.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSelect.ForeColor = System.Drawing.SystemColors.Control;
            this.btnSelect.Image = global::UFIDA.Retail.Components.Properties.Resources.btnSelect;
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
            this.btnClear.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.Control;
            this.btnClear.Image = global::UFIDA.Retail.Components.Properties.Resources.btnClear;
            this.btnClear.Location = new System.Drawing.Point(251, 2);
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(21, 18);
            this.btnClear.TabIndex = 3;
            this.btnClear.TabStop = false;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // ExRefControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.txt);
            this.Controls.Add(this.btnSelect);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExRefControl";
            this.Size = new System.Drawing.Size(292, 23);
            this.Resize += new System.EventHandler(this.RefControl_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
