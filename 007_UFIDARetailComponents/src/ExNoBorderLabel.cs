/*
 * A user control that shows a caption label followed by a content label. Text assigned through
 * ControlValue is checked as numeric and rewritten with the pattern from Format. Each resize fits
 * the control around both labels. Any change to the content text sets the parent form's HasChanged
 * property through reflection. Mustinput turns an empty required value into a message string.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// ExNoBorderLabel 的摘要说明。
    /// </summary>
    public class ExNoBorderLabel : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// The caption sits at the left edge, and every resize places the content label directly
        /// after it.
        /// </summary>
        private System.Windows.Forms.Label lblCaption;   //Caption标签
        private System.Windows.Forms.Label lblContext;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// 确定清除附加项有关事项 
        /// </summary>
        private string sIsClear = "1";
        //格式
        private string m_nFormat = "";
        /// <summary>
        /// 是否必须输入项
        /// </summary>
        private string sMustInput = "";

        /// <summary>
        /// Only stored and returned by TextMaxLen; no code here reads it to limit the text.
        /// </summary>
        private string _iMaxLen = "";

        public ExNoBorderLabel()
        {
            // 该调用是 Windows.Forms 窗体设计器所必需的。
            InitializeComponent();

            // Runs after InitializeComponent because it needs lblCaption to exist; it replaces the
            // designer caption with the resource string.
            this.ApplyUIText();
            this.CustomApplyUIText();
        }

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    // The container owns toolTip1, so this also releases the tooltip.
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
            this.lblCaption.AutoSize = true;
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Location = new System.Drawing.Point(8, 8);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(29, 12);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "标题";
            // 
            // lblContext
            // 
            this.lblContext.AutoSize = true;
            this.lblContext.Location = new System.Drawing.Point(40, 8);
            this.lblContext.Name = "lblContext";
            this.lblContext.Size = new System.Drawing.Size(0, 12);
            this.lblContext.TabIndex = 1;
            this.lblContext.TextChanged += new System.EventHandler(lblContext_TextChanged);
            this.lblContext.Resize += new System.EventHandler(this.ExLabel_Resize);
            // 
            // ExNoBorderLabel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblContext);
            this.Controls.Add(this.lblCaption);
            this.Name = "ExNoBorderLabel";
            this.Size = new System.Drawing.Size(128, 24);
            this.Resize += new System.EventHandler(this.ExLabel_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// Resize控件后,重绘控件内容
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ExLabel_Resize(object sender, System.EventArgs e)
        {
            // The control's height follows the content label. For example, content 12 high gives a
            // height of 14, and a caption 12 high then gets Top (14 - 12) / 2 = 1.
            this.Height = this.lblContext.Height + 2;
            this.lblContext.Top = 1;
            this.lblCaption.Left = 0;
            this.lblCaption.Top = (this.Height - lblCaption.Height) / 2;
            this.lblContext.Left = lblCaption.Width + lblCaption.Left;

            // The width is the sum of both labels plus 3. For example, caption 29 and content 60
            // give 92.
            this.Width = this.lblContext.Width + lblCaption.Width + 3;
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("是否必须输入项"),
        DefaultValue("")
        ]
        public string Mustinput
        {
            // The check runs only when the flag is exactly "1". Any other value, including the
            // default "", always returns "".
            get
            {
                // 根据组件里控件的必填项个性化值，追加判断
                if (sMustInput.Equals("1"))
                {
                    if (lblContext.Text.Equals(""))
                    {
                        // A non-empty return is a message meaning the value is missing; "" means
                        // the requirement is satisfied.
                        return UFIDA_Retail_Components.RES_STR_INFO_0330; //"请选择商品";
                    }
                    else
                    {
                        return "";
                    }
                }
                return "";
            }
            set
            {
                this.sMustInput = value;
            }
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("设置标题"),
        DefaultValue("标　题")
        ]
        public string Caption
        {
            get { return lblCaption.Text; }
            set
            {
                lblCaption.Text = value;
                this.lblContext.Left = lblCaption.Width + lblCaption.Left;
                // The caption becomes the tooltip only while none is set, so a value already given
                // through ToolTips is kept.
                if (toolTip1.GetToolTip(this) == "")
                {
                    toolTip1.SetToolTip(this, value);
                }
            }
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("提示文本"),
        DefaultValue("")
        ]
        public string ToolTips
        {
            get { return toolTip1.GetToolTip(this); }
            set { toolTip1.SetToolTip(this, value); }
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("文本内容"),
        DefaultValue("")
        ]
        public string ControlValue
        {
            get
            {
                return this.lblContext.Text;
            }
            set
            {
                this.lblContext.Text = value;

                // Every assignment is checked and reformatted at once; non-numeric text shows a
                // warning and stays as assigned.
                SetTextFormat();
            }
        }

        public string Isclear
        {
            get { return sIsClear; }
            set { sIsClear = value; }
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("文本内容"),
        DefaultValue("")
        ]
        public string Format
        {
            get
            {
                return this.m_nFormat;
            }
            set
            {
                this.m_nFormat = value;
                // Reformats the current content straight away with the new pattern.
                SetTextFormat();
            }
        }

        [
        Bindable(false),
        Category("Appearance"),
        Description("文本内容2"),
        DefaultValue("")
        ]
        public string MyText
        {
            get
            {
                return this.lblContext.Text;
            }
        }

        /// <summary>
        /// 文本最大长度
        /// </summary>
        public string TextMaxLen
        {
            get { return this._iMaxLen; }
            set { this._iMaxLen = value; }
        }

        private bool IsNumber(string str)
        {
            if (str.Length == 0)
            {
                return false;
            }

            try
            {
                Convert.ToDouble(str);
                return true;
            }
            catch
            {
                return false;
            }
        }

        private void SetTextFormat()
        {
            // Empty content is left alone without a warning, so Clear never triggers the numeric
            // check.
            if (lblContext.Text == "")
            {
                return;
            }

            if (lblContext.Text != "" && !Tools.IsNumeric(lblContext.Text))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0176); //"输入非数值型！"
                return;
            }
            Double dTemp = Convert.ToDouble(lblContext.Text);
            if (Format != null)
            {
                string strFormat = Tools.GetFormatText(Format);
                // Writing the formatted text raises TextChanged again, which marks the parent form
                // as changed. It does not run this method again, because only the ControlValue and
                // Format setters call it.
                lblContext.Text = dTemp.ToString(strFormat);
            }
        }

        public void Clear()
        {
            // Bypasses SetTextFormat but still raises TextChanged, so clearing also marks the
            // parent form as changed.
            this.lblContext.Text = "";
        }

        public void InitControl(XmlNode node)
        {
            // The initial value skips numeric checking and formatting, unlike ControlValue.
            this.lblContext.Text = Tools.GetControlInitValue(node);
        }

        #region trigger 当控件值改变时,控制父窗体值更改条件

        private void lblContext_TextChanged(object sender, EventArgs e)
        {
            ParentFormChangeCondition();
        }


        /// <summary>
        /// 当前控件值改变时,影响父窗体的HasChanged值改变
        /// </summary>
        private void ParentFormChangeCondition()
        {
            // The control has no parent form until it is hosted on one, so nothing is marked
            // before then.
            if (this.ParentForm == null)
                return;
            // The lookup is by name only, so any form that exposes a HasChanged property is
            // updated. Forms without one are silently ignored.
            System.Reflection.PropertyInfo pInfo = ParentForm.GetType().GetProperty("HasChanged");
            if (pInfo != null)
            {
                pInfo.SetValue(ParentForm, true, null);
            }
        }
        #endregion

        private void CustomApplyUIText()
        {
        }

        private void ApplyUIText()
        {
            //ExNoBorderLabel
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExNoBorderLabel_lblCaption_Text;
        }
    }
}
