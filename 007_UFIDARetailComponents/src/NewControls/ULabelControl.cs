/*
 * A composite display control that shows a caption label (labText), a value label (labValue) and
 * two image buttons (btnSelect and btnClear) in one row. Most properties pass straight through to
 * the two labels' text, font and colour, so several public names are aliases of the same label
 * property. Layout is done in ResizeSelf, which runs on every resize and whenever ShowIcon
 * changes. ResizeSelf sizes the control's height to the select button's image and places the
 * labels and buttons measured from the right edge. ShowBtnClear and AutoCaptionWidth only store
 * flags, which ResizeSelf reads on the next layout. Callers reach the buttons through SelectButton
 * and ClearButton to handle their clicks.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

using UFIDA.Retail.Components.Properties;


namespace UFIDA.Retail.Components.NewControls
{
    public class ULabelControl : UserControl
    {
        // 是否改变空间大小（高和宽）
        private bool _IsChangeSize = false;

        //btnClear Visible
        private bool _ShowBtnClear = true;

         // 是否根据文本长度自动调整标题长度
        private bool _bAutoCaptionWidth = false;

        // 提示文字
        private System.Windows.Forms.ToolTip toolTip1 = new System.Windows.Forms.ToolTip();

        /// <summary>
        /// InitializeComponent creates labText, labValue and both buttons; every property below
        /// dereferences them, so it must run before any of them is used.
        /// </summary>
        public ULabelControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// 是否改变空间大小（高和宽）
        /// </summary>
        [Description("是否改变空间大小（高和宽）")]
        public bool IsChangeSize
        {
            get
            {
                return this._IsChangeSize;
            }
            set
            {
                this._IsChangeSize = value;
            }
        }

        /// <summary>
        /// 触摸屏风格参照是否显示清除按钮
        /// </summary>
        [Description("触摸屏风格参照是否显示清除按钮")]
        public bool ShowBtnClear
        {
            get
            {
                return this._ShowBtnClear;
            }
            // Setting this does not re-run the layout; the new visibility is applied on the next
            // ResizeSelf, triggered by a resize or by setting ShowIcon.
            set
            {
                this._ShowBtnClear = value;
            }
        }
        
        /// <summary>
        /// 选择
        /// </summary>
        [Description("选择按钮")]
        public UFIDA.Retail.Components.UButton SelectButton
        {
            get
            {
                return btnSelect;
            }
        }

        /// <summary>
        /// 清空
        /// </summary>
        [Description("清空按钮")]
        public UFIDA.Retail.Components.UButton ClearButton
        {
            get
            {
                return btnClear;
            }
        }
        bool _showIcon = true;
        /// <summary>
        /// 是否显示清空，选择的图标
        /// </summary>
        [Description("是否显示选择的图标")]
        [Category("Appearance")]
        [Bindable(false)]
        [DefaultValue(true)]
        public bool ShowIcon
        {
            get
            {
               return this._showIcon;
            }
            set
            {
                // The field is set before ResizeSelf runs because ResizeSelf reads ShowIcon to
                // decide whether to hide the buttons.
                this._showIcon = value;
                ResizeSelf();
            }
        }

        /// <summary>
        /// 是否是根据标题宽度自适应宽度
        /// </summary>
        public bool AutoCaptionWidth
        {
            get
            {
                return _bAutoCaptionWidth;
            }
            set
            {
                _bAutoCaptionWidth = value;
            }
        }

        /// <summary>
        /// 控件标题
        /// </summary>
        public string Caption
        {
            get
            {
                return labText.Text;
            }
            // Changing the caption does not re-run the layout, so labText keeps its old width and
            // position until the next resize.
            set
            {
                labText.Text = value;
            }
        }

        /// <summary>
        /// 标题值
        /// </summary>
        public string Value
        {
            get
            {
                return this.labValue.Text;
            }
            // Same backing text as ControlValue, but this setter leaves the tooltip untouched.
            set
            {
                this.labValue.Text = value;
            }
        }

        /// <summary>
        /// 控件标题文本字体
        /// </summary>
        public Font TextFont
        {
            get
            {
                return labText.Font;
            }
            // TextFont and CaptionFont both read and write labText.Font, and TextColor and
            // CaptionForeColor both use labText.ForeColor.
            set
            {
                labText.Font = value;
            }
        }

        /// <summary>
        /// 控件值文本字体
        /// </summary>
        public Font ValueFont
        {
            get
            {
                return labValue.Font;
            }
            set
            {
                labValue.Font = value;
            }
        }

        /// <summary>
        /// 控件标题文本前景颜色
        /// </summary>
        public Color TextColor
        {
            get
            {
                return labText.ForeColor;
            }
            set
            {
                labText.ForeColor = value;
            }
        }

        /// <summary>
        /// 控件值文本前景颜色
        /// </summary>
        public Color ValueColor
        {
            get
            {
                return labValue.ForeColor;
            }
            set
            {
                labValue.ForeColor = value;
            }
        }

        /// <summary>
        /// 设置标题是否按文本长度适应
        /// </summary>
        /// <param name="isAutoWidth">bool</param>
        public void SetCaptionWidth(bool isAutoWidth)
        {
            // With false nothing is changed, including the AutoSize settings left by an earlier
            // call with true.
            if (isAutoWidth)
            {
                labText.AutoSize = true;
                labValue.AutoSize = true;
                Graphics g = this.CreateGraphics();
                Size sizeText = g.MeasureString(labText.Text, labText.Font).ToSize();
                // The value label gets the width left after the measured caption. For example, a
                // control width of 223 and a caption measured at 44 gives 223 - 44 - 1 = 178.
                labValue.Width = this.Width - sizeText.Width - 1;
                labValue.Height = this.Height;
                // The value label ends with AutoSize off and AutoEllipsis on, so a long value is
                // cut with an ellipsis inside the computed width instead of growing the label.
                labValue.AutoSize = false;
                labValue.AutoEllipsis = true;
            }
        }

        /// <summary>
        /// 标题左,中,右
        /// </summary>
        /// <param name="alignment">ContentAlignment</param>
        public void CaptionAlign(ContentAlignment alignment)
        {
            labText.TextAlign = alignment;
        }

        /// <summary>
        /// 值左，中,右
        /// </summary>
        /// <param name="alignment">ContentAlignment</param>
        public void ValueAlign(ContentAlignment alignment)
        {
            labValue.TextAlign = alignment;
        }
       
        #region 控件属性
        /// <summary>
        /// 设置控件提示文本
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.DefaultValue("")]
        [System.ComponentModel.Description("提示文本")]
        [System.ComponentModel.Bindable(false)]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(labText);
            }
            set
            {
                // The setter swaps in a new ToolTip instance, so any tooltip set earlier,
                // including the one ControlValue sets, is replaced by this text on labText.
                toolTip1.Dispose();
                toolTip1 = null;
                toolTip1 = components == null ? new System.Windows.Forms.ToolTip() : new System.Windows.Forms.ToolTip(components);
                toolTip1.SetToolTip(labText, value);
            }
        }
        /// <summary>
        /// 设置控件标题字体
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件标题字体")]
        public System.Drawing.Font CaptionFont
        {
            get
            {
                return this.labText.Font;
            }
            set
            {
                this.labText.Font = value;
            }
        }

        /// <summary>
        /// 设置控件标题字体颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件标题字体颜色")]
        public System.Drawing.Color CaptionForeColor
        {
            get
            {
                return this.labText.ForeColor;
            }
            set
            {
                this.labText.ForeColor = value;
            }
        }

        /// <summary>
        /// 设置控件文本字体颜色
        /// </summary>
        [System.ComponentModel.Category("Appearance")]
        [System.ComponentModel.Description("设置控件文本字体颜色")]
        public System.Drawing.Color TextForeColor
        {
            get
            {
                return this.labValue.ForeColor;
            }
            set
            {
                this.labValue.ForeColor = value;
            }
        }
        #endregion
       
        #region 控件值
        /// <summary>
        /// 文本
        /// </summary>
        [Description("控件值")]
        public string ControlValue
        {
            get
            {
                return this.labValue.Text;
            }
            set
            {
                this.labValue.Text = value;
                // The tooltip becomes the caption followed by the value. For example, "标题：" and
                // "0.00" give "标题：0.00", which replaces any text set through ToolTips.
                toolTip1.SetToolTip(labText, labText.Text + labValue.Text);
            }
        }

        #endregion    //   控件值

        #region 控件调整大小
        /// <summary>
        /// Resize
        /// </summary>
        /// <param name="e"></param>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Layout runs after the base handler so it uses the new Width and Height.
            ResizeSelf();
        }
        #endregion  // 控件调整大小
        #region 内部函数
        /// <summary>
        /// 内部函数,调整自身控件大小
        /// </summary>
        private void ResizeSelf()
        {
            // Without a background image on the select button no layout happens at all. The
            // designer gives it one, so this matters only if a caller clears it through
            // SelectButton.
            if (btnSelect.BackgroundImage != null)
            {
                using (Graphics g = this.CreateGraphics())
                {

                        // The control's height always follows the select icon's height, whatever
                        // height the caller set.
                        this.Height = this.btnSelect.BackgroundImage.Height;

                        this.labText.AutoSize = this.AutoCaptionWidth;
                        if (!this.AutoCaptionWidth)
                        {
                            // When the width is fixed, every caption in the same font gets the
                            // width of the reference string, whatever its own text is.
                            this.labText.Width = System.Convert.ToInt32(g.MeasureString(ControlResizer.U_ReferString, this.labText.Font).Width);
                        }

                        //Label的宽和高
                        SizeF sizef = g.MeasureString(this.Caption, this.labText.Font);
                        System.Drawing.Size size = sizef.ToSize();

                        // This centres the caption vertically and moves it 1 px up. For example, a
                        // height of 32 and a text height of 17 give (32 - 17) / 2 - 1 = 6.
                        this.labText.Top = (this.Height - size.Height) / 2 - 1;
                        this.labText.Left = 0;

                        if (!ShowIcon)
                        {
                            this.btnClear.Visible = false;
                            this.btnSelect.Visible = false;
                            this.labValue.Top = 0;
                            this.labValue.Height = btnSelect.BackgroundImage.Height;
                            // Without icons the value label fills everything to the right of the
                            // caption. For example, a width of 223 and a caption width of 60 give
                            // a value label 162 wide starting at 61.
                            this.labValue.Width = this.Width-labText.Width-1;
                            this.labValue.Left = labText.Width + 1;
                        }
                        else
                        {
                            this.btnClear.Visible = _ShowBtnClear;
                            this.btnSelect.Visible = true;
                            // When the clear button is hidden, neither button is moved, so
                            // btnSelect keeps its last Left and labValue's width is still measured
                            // from it.
                            if (_ShowBtnClear)
                            {
                                //清除按钮
                                this.labValue.Top = this.labText.Top;
                                this.btnSelect.Top = 0;
                                this.btnClear.Top = 0;
                                this.btnClear.Left = this.Width - btnClear.BackgroundImage.Width;
                                // The clear button sits flush right and the select button sits 4
                                // px to its left. For example, a width of 223 and 32 px images
                                // give clear.Left 191 and select.Left 155.
                                this.btnSelect.Left = btnClear.Left - btnSelect.BackgroundImage.Width - 4;
                            }
                            //描述文本长度
                            this.labValue.Width = btnSelect.Left - labText.Right;
                            // The value label spans from the caption's right edge to the select
                            // button and is shifted 5 px left, so it overlaps the caption. For
                            // example, labText.Right 60 and select.Left 155 give width 95 and left
                            // 55.
                            this.labValue.Left = labText.Right - 5;
                        }

                }
            }
        }
        #endregion   //内部函数

        private void btnSelect_Click(object sender,EventArgs e)
        {
           
        }
        private void btnClear_Click(object sender,EventArgs e)
        {
        }

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // This releases the designer container if it exists; the child controls are disposed
            // by the base class as members of Controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ULabelControl));
            this.labText = new System.Windows.Forms.Label();
            this.labValue = new System.Windows.Forms.Label();
            this.btnClear = new UFIDA.Retail.Components.UButton();
            this.btnSelect = new UFIDA.Retail.Components.UButton();
            this.SuspendLayout();
            // 
            // labText
            // 
            this.labText.AutoEllipsis = true;
            this.labText.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labText.Location = new System.Drawing.Point(3, 16);
            this.labText.Name = "labText";
            this.labText.Size = new System.Drawing.Size(44, 19);
            this.labText.TabIndex = 5;
            this.labText.Text = "标题：";
            this.labText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // labValue
            // 
            this.labValue.AutoEllipsis = true;
            this.labValue.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.labValue.Location = new System.Drawing.Point(33, 16);
            this.labValue.Name = "labValue";
            this.labValue.Size = new System.Drawing.Size(38, 19);
            this.labValue.TabIndex = 6;
            this.labValue.Text = "0.00";
            this.labValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // btnClear
            // 
            this.btnClear.AutoSizeWithBackgroudImage = false;
            this.btnClear.BackColor = System.Drawing.Color.Transparent;
            this.btnClear.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtnClear;
            this.btnClear.BorderColor = System.Drawing.Color.White;
            this.btnClear.BorderSize = 0F;
            this.btnClear.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnClear.DisabledBackgroundImage = ((System.Drawing.Image)(resources.GetObject("btnClear.DisabledBackgroundImage")));
            this.btnClear.DisabledForeColor = System.Drawing.Color.White;
            this.btnClear.Font = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnClear.ForeColor = System.Drawing.Color.White;
            this.btnClear.GroupName = "";
            this.btnClear.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnClear.HightLightBackgroundImage = null;
            this.btnClear.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnClear.HightLightFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnClear.HightLightForeColor = System.Drawing.Color.White;
            this.btnClear.Image = null;
            this.btnClear.IsHightLight = false;
            this.btnClear.IsLinearGradientBack = true;
            this.btnClear.IsRoundCorner = false;
            this.btnClear.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnClear.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnClear.LinearGradientScale = 1F;
            this.btnClear.Location = new System.Drawing.Point(165, 10);
            this.btnClear.Margin = new System.Windows.Forms.Padding(5, 3, 5, 3);
            this.btnClear.MouseDownBackColor = System.Drawing.Color.White;
            this.btnClear.MouseDownBackgroundImage = ((System.Drawing.Image)(resources.GetObject("btnClear.MouseDownBackgroundImage")));
            this.btnClear.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.btnClear.MouseDownFont = new System.Drawing.Font("微软雅黑", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnClear.MouseDownForeColor = System.Drawing.Color.White;
            this.btnClear.MouseEnterBackgroundImage = null;
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(32, 32);
            this.btnClear.TabIndex = 4;
            this.btnClear.TabStop = false;
            this.btnClear.TextImagePadding = 2;
            this.btnClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnClear.TextWrap = true;
            this.btnClear.Title = "";
            this.btnClear.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnClear.ToolTips = "";
            this.btnClear.VKCode = 0;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // btnSelect
            // 
            this.btnSelect.AutoSizeWithBackgroudImage = false;
            this.btnSelect.BackColor = System.Drawing.Color.Transparent;
            this.btnSelect.BackgroundImage = global::UFIDA.Retail.Components.Properties.Resources.formBtnSearch;
            this.btnSelect.BorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSelect.BorderSize = 0F;
            this.btnSelect.DialogResult = System.Windows.Forms.DialogResult.None;
            this.btnSelect.DisabledBackgroundImage = ((System.Drawing.Image)(resources.GetObject("btnSelect.DisabledBackgroundImage")));
            this.btnSelect.DisabledForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(173)))), ((int)(((byte)(173)))));
            this.btnSelect.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSelect.ForeColor = System.Drawing.SystemColors.Control;
            this.btnSelect.GroupName = "";
            this.btnSelect.HightLightBackColor = System.Drawing.SystemColors.Control;
            this.btnSelect.HightLightBackgroundImage = null;
            this.btnSelect.HightLightBorderColor = System.Drawing.SystemColors.ControlText;
            this.btnSelect.HightLightFont = new System.Drawing.Font("宋体", 9F);
            this.btnSelect.HightLightForeColor = System.Drawing.SystemColors.ControlText;
            this.btnSelect.Image = null;
            this.btnSelect.IsHightLight = false;
            this.btnSelect.IsLinearGradientBack = true;
            this.btnSelect.IsRoundCorner = false;
            this.btnSelect.LinearGradientFrontColor = System.Drawing.Color.White;
            this.btnSelect.LinearGradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical;
            this.btnSelect.LinearGradientScale = 1F;
            this.btnSelect.Location = new System.Drawing.Point(123, 10);
            this.btnSelect.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.btnSelect.MouseDownBackgroundImage = ((System.Drawing.Image)(resources.GetObject("btnSelect.MouseDownBackgroundImage")));
            this.btnSelect.MouseDownBorderColor = System.Drawing.SystemColors.Control;
            this.btnSelect.MouseDownFont = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSelect.MouseDownForeColor = System.Drawing.SystemColors.Control;
            this.btnSelect.MouseEnterBackgroundImage = null;
            this.btnSelect.Name = "btnSelect";
            this.btnSelect.Size = new System.Drawing.Size(32, 32);
            this.btnSelect.TabIndex = 3;
            this.btnSelect.TabStop = false;
            this.btnSelect.TextImagePadding = 2;
            this.btnSelect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btnSelect.TextWrap = true;
            this.btnSelect.Title = "";
            this.btnSelect.TitleFont = new System.Drawing.Font("宋体", 9F);
            this.btnSelect.ToolTips = "";
            this.btnSelect.VKCode = 0;
            this.btnSelect.Click += new System.EventHandler(this.btnSelect_Click);
            // 
            // ULabelControl
            // 
            this.Controls.Add(this.labValue);
            this.Controls.Add(this.labText);
            this.Controls.Add(this.btnClear);
            this.Controls.Add(this.btnSelect);
            this.Name = "ULabelControl";
            this.Size = new System.Drawing.Size(223, 52);
            this.ResumeLayout(false);

        }

        #endregion

        private System.ComponentModel.IContainer components;
        /// <summary>
        /// The buttons are exposed read-only through SelectButton and ClearButton; the labels are
        /// reached only through the pass-through properties.
        /// </summary>
        private UFIDA.Retail.Components.UButton btnSelect;
        private System.Windows.Forms.Label labText;
        private System.Windows.Forms.Label labValue;
        private UFIDA.Retail.Components.UButton btnClear;
    }
}
