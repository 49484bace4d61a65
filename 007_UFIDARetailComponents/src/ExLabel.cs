/*
 * A composite control pairs a caption label with a read-only content label and draws a line under
 * the content. Content assigned through ControlValue raises ValueChanged, and any change to the
 * content label's text, whether from ControlValue, Clear, InitControl or reformatting, marks the
 * host edit form as changed through ControlHelper. Layout is handed to ControlResizer on every
 * resize and caption change. Format reformats the current content only when that content is made
 * up entirely of digits. InitControl stores the Format attribute first and then assigns the
 * initial value directly, so that value is not reformatted and does not raise ValueChanged.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// exLabel 的摘要说明。
    /// </summary>
    public class ExLabel : System.Windows.Forms.UserControl, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IResizableControl
    {
        /// <summary>
        /// Backing value for ColSpan. It starts at 1 and is only stored and returned here.
        /// </summary>
        int conSpan = 1;
        /// <summary>
        /// Holds the alignment text exactly as it was given. The TextAlign setter maps only "right"
        /// and "center" (in any case) to an alignment and treats every other value as left.
        /// </summary>
        string strTextAlign = "left";//对齐方式
        private System.Windows.Forms.Label lblCaption;
        private System.Windows.Forms.Label lblContext;
        /// <summary>
        /// Null until Format is set. While it is null, SetTextFormat leaves the content untouched.
        /// </summary>
        private string m_nFormat;
        ///<summary>
        /// 变更内容事件
        ///</summary>
        public event CustomEventHandler ValueChanged;
        private string sIsClear = "1";
        private string m_sMustInput = "";//增加必输项属性
        private System.Windows.Forms.ToolTip toolTip1;
        private System.ComponentModel.IContainer components;
        private string _iMaxLen = "";
        private bool _bAutoCaptionWidth = false;
        /// <summary>
        /// ApplyUIText replaces the designer's caption with the resource string. TabStop is false
        /// so the Tab key passes over this display-only control.
        /// </summary>
        public ExLabel()
        {
            // 该调用是 Windows.Forms 窗体设计器所必需的。
            InitializeComponent();
            //多语言控制
            ApplyUIText();
            CustomApplyUIText();
            //
            this.TabStop = false;
        }

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only the container is disposed explicitly. It owns toolTip1 because the tooltip was
            // created with this.components.
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码
        /// <summary> 
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.lblContext = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 8);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 20);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "标题";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblContext
            // 
            this.lblContext.BackColor = System.Drawing.Color.Transparent;
            this.lblContext.Location = new System.Drawing.Point(44, 4);
            this.lblContext.Name = "lblContext";
            this.lblContext.Size = new System.Drawing.Size(160, 18);
            this.lblContext.TabIndex = 0;
            this.lblContext.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.lblContext.TextChanged += new System.EventHandler(this.lblContext_TextChanged);
            // 
            // ExLabel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblContext);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExLabel";
            this.Size = new System.Drawing.Size(216, 20);
            this.Resize += new System.EventHandler(this.ExLabel_Resize);
            this.ResumeLayout(false);

        }
        #endregion
        private void ExLabel_Resize(object sender, System.EventArgs e)
        {
            ResizeSelf();
        }

        /// <summary>
        /// Passes the AutoCaptionWidth flag so that ControlResizer can decide whether the caption
        /// width follows its text. The setter of AutoCaptionWidth does not call this, so a change
        /// takes effect on the next resize or caption change.
        /// </summary>
        private void ResizeSelf()
        {
            UFIDA.Retail.Components.ControlResizer.Resize(this, lblCaption, lblContext, AutoCaptionWidth);
        }

        #region 对外接口部分
        /// <summary>
        /// 文本格式化字符串。
        /// </summary>
        [Category("Appearance"), Bindable(false), Description("数据公式化"), DefaultValue(2)]
        public string Format
        {
            get { return m_nFormat; }
            // The setter reformats the text that is already shown. Content assigned later through
            // ControlValue or InitControl is not reformatted until Format is assigned again.
            set
            {
                m_nFormat = value;
                SetTextFormat();
            }
        }

        /// <summary>
        /// Returns true only when every character passes Char.IsDigit. The empty string also
        /// returns true, but callers check for it first. A sign, decimal point or space makes the
        /// result false, so "12.5" or "-3" is never reformatted.
        /// </summary>
        private bool IsNumber(string str)
        {
            for (int i = 0; i < str.Length; ++i)
            {
                if (!Char.IsDigit(str[i]))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// 文本数据格式化。
        /// </summary>
        private void SetTextFormat()
        {
            if (this.lblContext.Text == "")
            {
                return;
            }
            // Example: the content is "1234" and Format is "N2". The content becomes "1,234.00"
            // under a culture that uses those separators. The new text is no longer all digits, so
            // a second call leaves it alone. Setting the text also fires TextChanged, which marks
            // the form as changed.
            if (this.lblContext.Text != "" && IsNumber(this.lblContext.Text))
            {
                double number = Convert.ToDouble(this.lblContext.Text);
                if (this.Format != null)
                {
                    this.lblContext.Text = number.ToString(this.Format);
                }
            }
        }
        public string Isclear
        {
            get { return sIsClear; }
            set { sIsClear = value; }
        }

        public string Mustinput
        {
            get { return m_sMustInput; }
            set { m_sMustInput = value; }
        }

        public bool AutoCaptionWidth
        {
            get { return _bAutoCaptionWidth; }
            set { _bAutoCaptionWidth = value; }
        }
        /// <summary>
        /// 文本内容。
        /// </summary>
        [Category("Appearance"), Bindable(false), Description("设置标题"), DefaultValue("标　题")]
        public string Caption
        {
            get { return this.lblCaption.Text; }
            // The caption becomes the tooltip only while no tooltip exists. An explicit ToolTips
            // value, or the first caption that was set, is kept when later captions change. The
            // constructor sets lblCaption directly and so never creates a tooltip.
            set
            {
                this.lblCaption.Text = value;
                ResizeSelf();
                if (this.toolTip1.GetToolTip(this) == "")
                {
                    this.toolTip1.SetToolTip(this, value);
                }
            }
        }
        [Description("提示文本"), Category("Appearance"), DefaultValue(""), Bindable(false)]
        public string ToolTips
        {
            get { return this.toolTip1.GetToolTip(this); }
            set { this.toolTip1.SetToolTip(this, value); }
        }

        [Description("文本内容"), Category("Appearance"), DefaultValue(""), Bindable(false)]
        public string ControlValue
        {
            get { return this.lblContext.Text; }
            // ValueChanged fires on every assignment, even when the value does not change. The
            // event carries the control's Name, its runtime type name and "ValueChanged". This
            // path does not apply Format.
            set
            {
                this.lblContext.Text = value;
                if (ValueChanged != null)
                {
                    ValueChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "ValueChanged", EventArgs.Empty));
                }
            }
        }
        [Category("Appearance"), Description("文本内容2"), DefaultValue(""), Bindable(false)]
        public string MyText
        {
            // A read-only alias for the content text. It returns the same string as ControlValue.
            get { return this.lblContext.Text; }
        }

        public string TextMaxLen
        {
            get { return _iMaxLen; }
            set { _iMaxLen = value; }
        }

        /// <summary>
        /// 文本对齐方式。
        /// </summary>
        [Category("Appearance"), Description("对齐方式"), DefaultValue(""), Bindable(false)]
        public string TextAlign
        {
            get { return strTextAlign; }
            // The value must not be null because ToLower is called on it. For example, "Right" is
            // stored as "Right" and gives MiddleRight.
            set 
            { 
                if (value.ToLower() == "right")
                {
                    strTextAlign = value;
                    this.lblContext.TextAlign = ContentAlignment.MiddleRight;
                    return;
                }
                if (value.ToLower() == "center")
                {
                    strTextAlign = value;
                    this.lblContext.TextAlign = ContentAlignment.MiddleCenter;
                    return;
                }
                strTextAlign = value; 
                this.lblContext.TextAlign = ContentAlignment.MiddleLeft;
            }
        }
        #endregion

        #region - Clear 清空控件 -
        /// <summary>
        /// 重载IValueControl 的Clear方法。
        /// </summary>
        /// <remarks>改方法用户可以通过接口提供对传统控件的强制重载。</remarks>
        public void Clear()
        {
            // Writes the label directly, so ValueChanged is not raised. The label's TextChanged
            // handler still marks the edit form.
            this.lblContext.Text = "";
        }
        #endregion - Clear 清空控件 -

        #region - InitControl 初始化基本情况2008 07 05 以前-
        /// <summary>
        /// 根据配置的精度和格式化等信息初始化控件
        /// </summary>
        /// <param name="configNode">控件的配置信息节点</param>
        public void InitControl(XmlElement configNode)
        {
            // A null node leaves the control unchanged.
            if (configNode == null)
            {
                return;
            }
            if (configNode.Attributes["Format"] != null)
            {
                Format = configNode.Attributes["Format"].Value;
            }
            // Assigned after Format is stored, and without reformatting or raising ValueChanged.
            // The TextChanged handler still marks the edit form.
            this.lblContext.Text = Tools.GetControlInitValue(configNode);
        }
        #endregion - InitControl 初始化基本情况 -

        private void lblContext_TextChanged(object sender, System.EventArgs e)
        {
            // Every change to the content label's text goes through here.
            ParentFormChangeCondition();//改变控件的状态
        }

        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // The line runs from the content label's left edge to its right edge at y = label
            // height + 1. With the designer height of 18 it is drawn at y = 19.
            e.Graphics.DrawLine(new Pen(SystemColors.ControlText), lblContext.Location.X, lblContext.Height + 1, lblContext.Location.X + lblContext.Width, lblContext.Height + 1);
        }

        #region - UserControl TabOrder 不能响应Tab键的问题 -

        /// <summary>
        /// ColSpan表示一个控件（如：ExComBox,ExInputBox,ExLabel）占几个单元格(ColSpan,是roobar的属性，rootbar默认为4列为了能够横跨多列，用该属性来表示占几个单元格。例如：ColSpan=2,表示该控件占2个单元格。
        /// </summary>
        public int ColSpan
        {
            // Only stored. A layout host reads it to decide how many grid cells the control spans.
            get { return conSpan; }
            set { conSpan = value; }
        }
        #endregion - UserControl TabOrder 不能响应Tab键的问题 -
        private void CustomApplyUIText()
        {
        }
        /// <summary>
        /// Called from the constructor, after InitializeComponent, so that it overwrites the
        /// designer's caption text.
        /// </summary>
        private void ApplyUIText()
        {
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExLabel_lblCaption_Text;
        }
    }
}
