/*
 * Wraps a standard check box as a value control whose checked state is read and written as the
 * string ControlValue, and through QueryValue on query screens. InitControl sets that state from
 * XML configuration and Clear resets it. The constructor first wires the designer Resize handler,
 * then the Click and CheckedChanged handlers, which re-raise state changes as the class's own
 * events. Height is pinned to 21 pixels, Enter moves focus like Tab, and EnableControl sets both
 * Enabled and TabStop from a string.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components {
    /// <summary>
    ///自定义Check控件
    ///直接继承公共控件CheckBox，主要控件风格
    ///做一次初始化
    /// </summary>
    public class ExCheckBox : System.Windows.Forms.CheckBox, IValueControl, UFIDA.Retail.Interfaces.IQueryControl, UFIDA.Retail.Interfaces.IResizableControl {
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Backing store for Isclear, defaulting to "1"; this class only stores and returns it.
        /// </summary>
        private string sIsClear = "1";
        private string _iMaxLen = "";
        /// <summary>
        /// Column span reported through ColSpan for query layouts; defaults to 1.
        /// </summary>
        private int conSpan = 1;

        public ExCheckBox() {
            InitializeComponent();
            myInitializeComponent();
        }

        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码
        private void InitializeComponent() {
            // 
            // ExCheckBox
            // 
            this.Resize += new System.EventHandler(this.ExCheckBox_Resize);
        }
        #endregion

        #region  添加事件
        /// <summary>
        ///当复选框被选定时发生
        /// </summary>
        public event CustomEventHandler CheckBoxClick;

        /// <summary>
        /// 当复选框被选定时发生
        /// </summary>
        public event CustomEventHandler CheckBoxCheckedChanged;

        /// <summary>
        /// 选定状态（ControlValue）改变后（报表查询条件联动）
        /// </summary>
        public event EventHandler ValueChanged;
        #endregion

        /// <summary>
        /// Runs after InitializeComponent. Because of this subscription, every change of Checked
        /// reaches ExCheckBox_CheckedChanged, including changes made through ControlValue or Clear.
        /// </summary>
        private void myInitializeComponent() {
            this.Click += new System.EventHandler(this.ExCheckBox_Click);
            this.CheckedChanged += new System.EventHandler(this.ExCheckBox_CheckedChanged);
            this.TextAlign = ContentAlignment.MiddleLeft;
            this.CheckAlign = ContentAlignment.MiddleLeft;
        }

        #region  属性
        /// <summary>
        /// 控件的值
        /// </summary>
        [System.ComponentModel.Description("控件的值"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("False")]
        public string ControlValue {
            // Returns Checked as bool.ToString(), so the result is "True" or "False", never "1" or
            // "0".
            get {
                return this.Checked.ToString();
            }
            set {
                // Value must not be null, because Trim is called on it; blank or whitespace-only
                // text unchecks the box.
                if (value.Trim().Length == 0) {
                    this.Checked = false;
                    return;
                }

                // The trimmed, lowercased value is searched for inside the literal "true,1". For
                // example, "True" and " 1 " are found and check the box, while "False" or "0" are
                // not found and uncheck it.
                if ("true,1".IndexOf(value.Trim().ToLower()) >= 0) {
                    this.Checked = true;
                }
                else {
                    this.Checked = false;
                }
            }
        }

        /// <summary>
        /// 文本内容2
        /// </summary>
        [System.ComponentModel.Description("文本内容2"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
        public string MyText {
            get {
                // Returns a display word rather than the "True"/"False" form of ControlValue: 否
                // when unchecked, 是 when checked.
                if (!this.Checked) return "否";
                return "是";
            }
        }

        /// <summary>
        /// 标题
        /// </summary>
        [System.ComponentModel.Description("设置标题"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("标　题")]
        public string Caption {
            get {
                return this.Text;
            }
            set {
                // Caption is another name for the check box's own Text.
                this.Text = value;
            }
        }

        /// <summary>
        /// 提示文本
        /// </summary>
        [System.ComponentModel.Description("提示文本"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
        public string ToolTips {
            get {
                return this.Text;
            }
            set {
            }
        }

        /// <summary>
        /// 文本对齐方式
        /// </summary>
        [System.ComponentModel.Description("文本对齐方式"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue(ContentAlignment.MiddleLeft)]
        public override System.Drawing.ContentAlignment TextAlign {
            get {
                return base.TextAlign;
            }
            set {
                base.TextAlign = value;
            }
        }

        /// <summary>
        /// 是否清空控件的值
        /// </summary>
        [System.ComponentModel.Description("是否清空控件的值"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("1")]
        public string Isclear {
            get {
                return sIsClear;
            }
            set {
                this.sIsClear = value;
            }
        }

        /// <summary>
        /// 是否必须输入项
        /// </summary>
        [System.ComponentModel.Description("是否必须输入项"), System.ComponentModel.Category("Appearance"), System.ComponentModel.Bindable(false), System.ComponentModel.DefaultValue("")]
        public string Mustinput {
            get {
                return "";
            }
        }

        public string TextMaxLen {
            get {
                return _iMaxLen;
            }
            set {
                this._iMaxLen = value;
            }
        }
        #endregion
        //-------------------------封装方法-------------------
        #region InitControl  初始化控件
        public void InitControl(System.Xml.XmlElement configNode) {
            System.Xml.XmlNode param = configNode;
            // The configured initial value goes through the ControlValue setter, so it follows the
            // same true/1 parsing and can raise the change events.
            ControlValue = Tools.GetControlInitValue(param);
        }
        #endregion

        #region  自定义事件触发方法
        private void ExCheckBox_Click(object sender, System.EventArgs e) {
            // Re-raises the click only when there are subscribers, tagged with the control's name,
            // runtime type name and the event name.
            if (this.CheckBoxClick != null)
                this.CheckBoxClick(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name, this.GetType().ToString(), "CheckBoxClick", e));
        }

        private void ExCheckBox_CheckedChanged(object sender, System.EventArgs e) {
            // CheckBoxCheckedChanged fires before ValueChanged. Both get the original EventArgs,
            // the first wrapped with name, type and event name.
            if (this.CheckBoxCheckedChanged != null)
                this.CheckBoxCheckedChanged(this, new UFIDA.Retail.Components.gerenalEventAgrs(this.Name, this.GetType().ToString(), "CheckBoxCheckedChanged", e));
            if (this.ValueChanged != null)
                this.ValueChanged(this, e);
        }
        #endregion
        /// <summary>
        /// 回车
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e) {
            // Enter sends Tab and Shift+Enter sends Shift+Tab through SendKeys; the key still
            // reaches base.OnKeyDown afterwards.
            if ((e.KeyCode == Keys.Return)) {
                SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
            }
            base.OnKeyDown(e);
        }

        public void Clear() {
            // Unchecks through ControlValue, so the change events follow only if the box was
            // checked.
            this.ControlValue = "False";
        }

        private void ExCheckBox_Resize(object sender, System.EventArgs e) {
            // Forces a fixed 21-pixel height whatever size a designer or layout asks for; a
            // repeated call finds the height already 21, so it settles.
            this.Height = 21;
        }

        #region   设计时显示的属性
        public string EnableControl {
            get {
                return Enabled.ToString();
            }
            set {
                bool enable = false;
                try {
                    // Convert.ToBoolean accepts only "True" or "False" in any case. Other text
                    // such as "1" throws and is treated as false, and a null string also gives
                    // false.
                    enable = System.Convert.ToBoolean(value);
                }
                catch {
                    enable = false;
                }
                Enabled = enable;
                // Keeps TabStop matching the Enabled state just set.
                this.TabStop = this.Enabled;
            }
        }
        #endregion

		#region 查询接口
        public string QueryValue
        {
            get
            {
                // Query screens read and write the same "True"/"False" text as ControlValue.
                return this.ControlValue;
            }
            set
            {
                this.ControlValue = value;
            }
        }

        public int ColSpan
        {
            get
            {
                return conSpan;
            }
            set
            {
                // Stored as given, with no range check.
                conSpan = value;
            }
        }
		#endregion
    }
}
