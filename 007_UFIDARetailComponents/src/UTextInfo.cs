/*
 * A composite WinForms field that pairs a caption label with a UTextBox, takes its settings from
 * XML attributes or properties, and lays the two out again on every resize. The inner text box's
 * key, focus, validation and text events are handled here, and most of them are re-raised as
 * CustomEventHandler events carrying gerenalEventAgrs. Text is filtered by character lists on each
 * change and date-checked on Validating, Enter or Tab. It can also be formatted as a number or
 * date, and a placeholder label is shown while the box is empty. The bNotInput flag is shared by
 * these paths: programmatic writes set it so the text-change handler does not mark the parent form
 * as edited.
 */
using System;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.ComponentModel;
using System.Xml;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Components
{
    [ToolboxBitmap(typeof(TextBox))]
    public class UTextInfo : System.Windows.Forms.UserControl, IFocusable, IValueControl, IFormatable, UFIDA.Retail.Interfaces.IQueryControl, UFIDA.Retail.Interfaces.IResizableControl
    {
        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.Container components = null;
        System.Windows.Forms.Label lblCaption;
        public UTextBox TextBox;
        private System.Windows.Forms.ToolTip toolTip1;
        private bool m_Locked = false;
        private bool m_bisNumber = false;
        private bool bCausesValidation = false;
        /// <summary>
        /// Set to true around programmatic writes to the text box (Clear, ControlValue, Format,
        /// InitControl and the character filter) so txt_TextChanged skips
        /// ParentFormChangeCondition; a write made while it is false, such as through the Text
        /// setter, counts as user input and marks the parent form as changed.
        /// </summary>
        private bool bNotInput = false;
        /// <summary>
        /// Format string handed to Tools.GetFormatText in SetTextFormat; an empty string switches
        /// formatting off.
        /// </summary>
        String m_nFormat = "";
        String sIsClear = "1";
        /// <summary>
        /// Raw flag set through Mustinput; only the value "1" makes the getter report a
        /// missing-input message.
        /// </summary>
        String sMustInput = "";
        /// <summary>
        /// When true and no TextKeyDown subscriber is attached, Enter in the text box is turned
        /// into Tab (or Shift+Tab) once the text validates.
        /// </summary>
        public bool IsEnterGoNextControl = true;
        Color myBackColor = SystemColors.Control;
        /// <summary>
        /// Each public event below only adds to or removes from its private delegate; the txt_
        /// handlers raise that delegate with a gerenalEventAgrs built from this control's Name, its
        /// type name, the event name and the original event args.
        /// </summary>
        CustomEventHandler GeneralTextChanged;
        /// <summary>
        /// 当文本控件中的文本发生Changed时发生
        /// </summary>
        public event CustomEventHandler TextChanged
        {
            add
            {
                this.GeneralTextChanged += value;
            }
            remove
            {
                this.GeneralTextChanged -= value;
            }
        }
        CustomEventHandler GeneralTextEnter;
        /// <summary>
        /// 当文本控件得到焦点时发生
        /// </summary>
        public event CustomEventHandler TextEnter
        {
            add
            {
                this.GeneralTextEnter += value;
            }
            remove
            {
                this.GeneralTextEnter -= value;
            }
        }
        CustomEventHandler GeneralTextDoubleClick;
        /// <summary>
        /// 当文本控件双击时发生
        /// </summary>
        public event CustomEventHandler TextDoubleClick
        {
            add
            {
                this.GeneralTextDoubleClick += value;
            }
            remove
            {
                this.GeneralTextDoubleClick -= value;
            }
        }
        CustomEventHandler GeneralTextKeyDown;
        /// <summary>
        /// 当按下键时被激发
        /// </summary>
        public event CustomEventHandler TextKeyDown
        {
            add
            {
                this.GeneralTextKeyDown += value;
            }
            remove
            {
                this.GeneralTextKeyDown -= value;
            }
        }
        CustomEventHandler GeneralTextValidating;
        /// <summary>
        /// 当光标离开文本框时发生
        /// </summary>
        public event CustomEventHandler TextValidating
        {
            add
            {
                this.GeneralTextValidating += value;
            }
            remove
            {
                this.GeneralTextValidating -= value;
            }
        }
        CustomEventHandler GeneralTextLeave;
        /// <summary>
        /// 当文本框失去焦点时发生
        /// </summary>
        public event CustomEventHandler TextLeave
        {
            add
            {
                this.GeneralTextLeave += value;
            }
            remove
            {
                this.GeneralTextLeave -= value;
            }
        }
        /// <summary>
        /// 输入数据的最大值，超过此值则不进行处理
        /// </summary>
        int _iMaxLen = 256;
        /// <summary>
        /// 输入数据的数据类型
        /// </summary>
        String _texttype = "text";
        /// <summary>
        /// Last value accepted by the EnableControl setter; it keeps its previous value when
        /// Tools.GetBoolColumnValue throws.
        /// </summary>
        String _EnableControl = "True";



        //是否自动调整Caption的宽度 以适应中文 处理宽度不够的问题
        private bool _bAutoCaptionWidth = false;


        /// <summary>
        /// Clicks on the placeholder land on the label lying over the text box, so focus is handed
        /// to the text box here.
        /// </summary>
        private void lbBackText_Click(object sender, EventArgs e)
        {
            TextBox.Focus();
        }

        public void SetFocus()
        {
            this.TextBox.Focus();
        }
        //小文本框背景
        Label lbBackText;
        /// <summary>
        /// Placeholder text drawn over the empty text box by lbBackText; null until BackText is
        /// set.
        /// </summary>
        string backText;
        #region Init
        #region UTextInfo
        public UTextInfo()
        {
            // InitializeComponent has to run first because it creates lblCaption and TextBox;
            // ApplyUIText then replaces the designer caption with the resource string.
            InitializeComponent();
            ApplyUIText();

            // Handlers go on the inner text box of UTextBox, so key, focus, validation and text
            // events come from the editing control itself rather than from this wrapper.
            TextBox.TextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(txt_KeyDown);
            TextBox.TextBox.SizeChanged += new EventHandler(TextBox_SizeChanged);
            TextBox.TextBox.Enter += new System.EventHandler(txt_Enter);
            TextBox.TextBox.DoubleClick += new System.EventHandler(txt_DoubleClick);
            TextBox.TextBox.Leave += new System.EventHandler(txt_Leave);
            TextBox.TextBox.KeyPress += new KeyPressEventHandler(txt_KeyPress);
            TextBox.TextBox.Validating += new CancelEventHandler(txt_Validating);
            TextBox.TextBox.TextChanged += new EventHandler(txt_TextChanged);
        }
        #endregion UTextInfo

        #region ResizeSelf
        /// <summary>
        /// 根据 Caption 的大小 重新调整大小
        /// </summary>
        public void ResizeSelf()
        {
            Graphics myGraphics = this.CreateGraphics();
            // With AutoCaptionWidth false, every caption gets the width of ControlResizer.U_ReferString in
            // the caption font, so fields line up regardless of caption text.
            lblCaption.AutoSize = this.AutoCaptionWidth;
            if (this.AutoCaptionWidth == false)
            {
                //使用标准的英文字符来测试 避免中文问题

                lblCaption.Width = Convert.ToInt32(myGraphics.MeasureString(ControlResizer.U_ReferString, lblCaption.Font).Width);
            }
            // The measured caption height is used only to centre the label vertically; the label
            // width comes from AutoSize or from the reference string above.
            System.Drawing.Size MeaSize = myGraphics.MeasureString(this.Caption, lblCaption.Font).ToSize();
            // A zero caption width leaves the whole width to the text box; otherwise the box fills
            // what remains after the label and a 1-pixel gap. Example: Width 245 and label width
            // 80 give a box 164 wide placed at x 81.
            if (lblCaption.Width == 0)
                TextBox.Width = this.Width;
            else
                TextBox.Width = this.Width - lblCaption.Width - 1;
            TextBox.Height = this.Height;
            int lx = 0;
            // Centres the caption on the control height plus one pixel: Height 35 and a measured
            // height of 14 give (35 - 14) / 2 + 1 = 11, integer division dropping the half.
            int ly = (this.Height - MeaSize.Height) / 2 + 1;
            if (lblCaption.Width == 0)
            {//如果没有标题 那么就只有文本框显示
                lblCaption.Visible = false;
                TextBox.Visible = true;
                TextBox.Location = new Point(0, 0);
            }
            else
            {
                lblCaption.Visible = true;
                TextBox.Visible = true;
                lblCaption.Location = new Point(lx, ly);
                TextBox.Location = new Point(lblCaption.Width + 1, 0);
            }

            // The Graphics from CreateGraphics is released before ControlResizer.USetCaptionWidth
            // is called with the label, the text box and the AutoCaptionWidth flag, after the
            // local layout is done.
            myGraphics.Dispose();
            //调整使标题和控件上下对齐
            ControlResizer.USetCaptionWidth(this, this.lblCaption, this.TextBox, this.AutoCaptionWidth);
        }
        #endregion

        #region InitControl(XMLElement)
        /// <summary>
        /// Applies configuration attributes one by one; an attribute that is absent leaves the
        /// current setting, and a null node changes nothing.
        /// </summary>
        public void InitControl(XmlElement configNode)
        {
            if (configNode == null)
            {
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
            // TextMaxLength is read after TextMaxLen, so when both attributes are present the
            // second one decides the length limit.
            if (configNode.Attributes["TextMaxLength"] != null)
            {
                this.TextMaxLen = configNode.Attributes["TextMaxLength"].Value;
            }
            // This value is written without the bNotInput guard, and the text is replaced at the
            // end of the method by the value from Tools.GetControlInitValue.
            if (configNode.Attributes["Value"] != null)
            {
                this.TextBox.Text = configNode.Attributes["Value"].Value;
            }

            if (configNode.Attributes["TextImeMode"] != null)
            {
                // The attribute text goes through the ImeMode TypeConverter, so it must name an
                // ImeMode member.
                TextBox.ImeMode = (System.Windows.Forms.ImeMode)System.ComponentModel.TypeDescriptor.GetConverter(typeof(System.Windows.Forms.ImeMode)).ConvertFrom(configNode.Attributes["TextImeMode"].Value);
            }
            if (configNode.Attributes["BackText"] != null)
            {
                BackText = configNode.Attributes["BackText"].Value;
            }
            if (configNode.Attributes["AutoCaptionWidth"] != null)
            {
                // Convert.ToBoolean accepts "True" or "False" in any letter case; the new setting
                // takes effect at the next ResizeSelf, because the setter does no layout.
                AutoCaptionWidth = Convert.ToBoolean(configNode.Attributes["AutoCaptionWidth"].Value);
            }
            if (configNode.Attributes["DenyChars"] != null)
            {
                DenyChars = configNode.Attributes["DenyChars"].Value;
            }
            if (configNode.Attributes["AllowChars"] != null)
            {
                AllowChars = configNode.Attributes["AllowChars"].Value;
            }


            
            // The final initial value is written with bNotInput set, so loading a configuration
            // does not mark the parent form as edited.
            bNotInput = true;
            this.TextBox.Text = UFIDA.Retail.Common.Tools.GetControlInitValue(configNode);
            bNotInput = false;
        }


        #endregion InitControl(XMLElement)
        #endregion


        #region Property


        /// <summary>
		/// 设置或获得文本框中的内容
		/// </summary>
        [Browsable(true), EditorBrowsable(EditorBrowsableState.Always), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Bindable(true), Description("设置控件文本"), Category("Appearance")]
        public override String Text
        {
            get
            {
                // Maps straight to the inner text box; unlike ControlValue, the setter neither
                // formats nor sets bNotInput, so a change made here counts as user input.
                return this.TextBox.Text;
            }
            set
            {
                this.TextBox.Text = value;
            }
        }
        [Category("Appearance"), Description("设置控件字体")]
        public override System.Drawing.Font Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                // The Equals check skips relayout when the same font is assigned again; a new font
                // goes to both children before ResizeSelf remeasures the caption.
                if (!base.Font.Equals(value))
                {
                    base.Font = value;
                    this.lblCaption.Font = value;
                    this.TextBox.Font = value;
                    this.ResizeSelf();
                }
            }
        }
        public System.Drawing.Font TextFont
        {
            get
            {
                return base.Font;
            }
            set
            {
                this.TextBox.Font = value;
            }
        }

        /// <summary>
        /// 设置控件文本框边框颜色
        /// </summary>
        [Category("Appearance"), Description("设置控件文本框边框颜色")]
        public System.Drawing.Color BorderColor
        {
            get
            {
                return TextBox.BorderColor;
            }
            set
            {
                // The border colour is pushed to the text box, and a repaint is requested only
                // when the colour actually changes.
                if (!TextBox.BorderColor.Equals(value))
                {
                    TextBox.BorderColor = value;
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// 设置控件获得焦点时边框颜色
        /// </summary>
        [Category("Appearance"), Description("设置控件得到焦点时边框颜色")]
        public System.Drawing.Color GotFocusBorderColor
        {
            get
            {
                return TextBox.GotFocusBorderColor;
            }
            set
            {
                if (!TextBox.GotFocusBorderColor.Equals(value))
                {
                    TextBox.GotFocusBorderColor = value;
                }
            }
        }


		/// <summary>
		/// 设置文本框中内容的最大长度
		/// </summary>
        public String TextMaxLen
        {
            get
            {
                return TextBox.TextBox.MaxLength.ToString();
            }
            set
            {
                // Any value that does not parse, or that lies outside 1 to _iMaxLen, falls back to
                // _iMaxLen: "20" gives 20, while "0", "300" or "abc" give 256.
                int i = 0;
                try
                {
                    i = Convert.ToInt32(value);
                }
                catch
                {
                    i = 0;
                }
                if ((i <= 0) || (i > this._iMaxLen))
                {
                    TextBox.TextBox.MaxLength = this._iMaxLen;
                    return;
                }
                TextBox.TextBox.MaxLength = i;
            }
        }

		/// <summary>
		/// 设置文本框中内容的数据类型
		/// </summary>
        public String TextDataType
        {
            get
            {
                return this._texttype;
            }
            set
            {
                this._texttype = value;
            }
        }
        /// <summary>
        /// The test trims and ignores case, so " Date " also counts; SetTextFormat and ValidateText
        /// make the same check through ToUpper.
        /// </summary>
        private Boolean IsDateType()
        {
            if (_texttype.Trim().ToLower() == "date")
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// 设置控件是否可用
        /// </summary>
        public String EnableControl
        {
            get
            {
                return this._EnableControl;
            }
            set
            {
                // The string is turned into a bool by Tools.GetBoolColumnValue; if that throws,
                // the control is disabled but _EnableControl keeps its previous value.
                bool bEnabled = false;
                try
                {
                    bEnabled = Tools.GetBoolColumnValue(value);
                    this._EnableControl = value;
                }
                catch
                {
                    bEnabled = false;
                }
                // TabStop follows the enabled state so that Tab passes over a disabled field, and
                // the caption turns grey instead of using the control's ForeColor.
                this.TabStop = bEnabled;
                this.TextBox.Enabled = bEnabled;
                //设置Caption颜色
                if (bEnabled)
                    lblCaption.ForeColor = this.ForeColor;
                else
                    lblCaption.ForeColor = System.Drawing.Color.FromArgb(173, 173, 173);
            }
        }

        public String AutoTitleWidth
        {
            get
            {
                return this._bAutoCaptionWidth.ToString();
            }
            set
            {
                // The value is searched for as a substring of "True,true,1", so "True", "true" and
                // "1" select automatic width while "False" and "0" do not; no relayout happens
                // here.
                if ("True,true,1".IndexOf(value) >= 0)
                {
                    _bAutoCaptionWidth = true;
                }
                else
                {
                    this._bAutoCaptionWidth = false;
                }
            }
        }
       
        /// <summary>
        /// Shares _bAutoCaptionWidth with AutoTitleWidth; the value is read by the next ResizeSelf,
        /// such as on resize or when Caption or Font changes.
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
		/// 设置是否必须输入项
		/// </summary>
        [Description("是否必须输入项")]
        [DefaultValue("")]
        [Category("Appearance")]
        [Bindable(false)]
        public string Mustinput
        {
            get
            {
                // The getter returns a message rather than the stored flag. With the flag set to
                // "1" and empty text, it yields the resource text, an underscore and the caption;
                // in every other case it yields an empty string.
                if (sMustInput.Equals("1"))
                {
                    if (TextBox.Text.Equals(""))
                    {
                        return UFIDA_Retail_Components.RES_STR_INFO_0329 + "_" + Caption;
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
        /// 是否清空控件的值
        /// </summary>
        [Bindable(false)]
        [DefaultValue("1")]
        [Category("Appearance")]
        [Description("是否清空控件的值")]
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
        /// 输入法模式
        /// </summary>
        [Description("输入法模式")]
        [Category("Appearance")]
        public string TextImeMode
        {
            get
            {
                return this.TextBox.ImeMode.ToString();
            }
            set
            {
                // Same ImeMode TypeConverter route as in InitControl, so the value must name an
                // ImeMode member; the getter returns that member's name.
                this.TextBox.ImeMode = (System.Windows.Forms.ImeMode)System.ComponentModel.TypeDescriptor.GetConverter(typeof(System.Windows.Forms.ImeMode)).ConvertFrom(value);
            }
        }
		/// <summary>
		/// 设置背景颜色
		/// </summary>
        [Bindable(false)]
        [Category("Appearance")]
		[Description("设置背景颜色")]
        public System.Drawing.Color CaptionBackColor
        {
            get
            {
                return myBackColor;
            }
            set
            {
                // The colour is kept in myBackColor for the getter and is also applied to the
                // caption label.
                myBackColor = value;
                lblCaption.BackColor = value;
            }
        }

		/// <summary>
		/// 设置文本框中标题的内容
		/// </summary>
        [Description("设置标题")]
        [Bindable(false)]
        [Category("Appearance")]
        [DefaultValue("标\u3000题")]
        public String Caption
        {
            get
            {
                return lblCaption.Text;
            }
            set
            {
                lblCaption.Text = value; 
                // ResizeSelf relays out the control for the new caption. The tooltip is rebuilt
                // from the caption only while the label has no tooltip text, so the first
                // non-empty caption becomes the tooltip, and a later caption or a tooltip set
                // through ToolTips is kept.
                ResizeSelf();
                if (toolTip1.GetToolTip(lblCaption) == "")
                {
                    toolTip1.Dispose();
                    toolTip1 = null;
                    toolTip1 = new System.Windows.Forms.ToolTip(this.components);
                    toolTip1.SetToolTip(lblCaption, value);
                }
            }
        }
        
		/// <summary>
		/// 设置文本框中标题的字体
		/// </summary>
        [Category("Appearance")]
        [Description("设置标题的字体")]
        public System.Drawing.Font CaptionFont
        {
            get
            {
                return this.lblCaption.Font;
            }
            set
            {
                this.lblCaption.Font = value;
            }
        }
        
		/// <summary>
		/// 设置文本框中标题的颜色
		/// </summary>
        [Category("Appearance")]
        [Description("设置标题的字体颜色")]
        public System.Drawing.Color CaptionForeColor
        {
            get
            {
                return this.lblCaption.ForeColor;
            }
            set
            {
                this.lblCaption.ForeColor = value;
            }
        }




        public string BackText
        {
            get
            {
                return backText;
            }
            set
            {
                // A non-empty value creates the placeholder label once, with the text box back
                // colour, brings it in front of the text box and positions it through SetBackText;
                // an empty or null value only hides a label that already exists.
                backText = value;
                if (!string.IsNullOrEmpty(value))
                {
                    if (this.lbBackText == null)
                    {
                        lbBackText = new Label();
                        lbBackText.TextAlign = ContentAlignment.MiddleRight;
                        lbBackText.BackColor = this.TextBox.BackColor;
                        lbBackText.Click += new EventHandler(lbBackText_Click);
                        this.Controls.Add(lbBackText);
                    }
                    lbBackText.Text = this.BackText;
                    lbBackText.BringToFront();
                    SetBackText();
                }
                else
                {
                    if (lbBackText != null)
                        lbBackText.Visible = false;
                }
            }
        }

        private void SetBackText()
        {
            if (this.lbBackText == null
                || this.BackText == null)
            {
                return; 
            }
            // The label shows only while the box is empty and sits inside its border: a box at
            // (81, 0) sized 164 by 35 gives a label at (84, 2) sized 160 by 31. Text changes and
            // text box resizes both call this, so position and visibility stay in step.
            this.lbBackText.Visible = string.IsNullOrEmpty(this.TextBox.Text);
            this.lbBackText.Top = this.TextBox.Top + 2;
            this.lbBackText.Left = this.TextBox.Left + 3;
            this.lbBackText.Width = this.TextBox.Width - 4;
            this.lbBackText.Height = this.TextBox.Height - 4;
        }
        

		/// <summary>
		/// 设置或获得提示文本
		/// </summary>
        [DefaultValue("")]
        [Bindable(false)]
        [Category("Appearance")]
        [Description("提示文本")]
        public string ToolTips
        {
            get
            {
                return toolTip1.GetToolTip(lblCaption);
            }
            set
            {
                // The old ToolTip is disposed and a new one is registered with components, so the
                // control's Dispose also releases it.
                toolTip1.Dispose();
                toolTip1 = null;
                toolTip1 = new System.Windows.Forms.ToolTip(this.components);
                toolTip1.SetToolTip(lblCaption, value);
            }
        }
		/// <summary>
		/// 设置或获得是否可以对文字进行修改
		/// </summary>
        [Category("Behavior")]
        [DefaultValue(false)]
        [Bindable(false)]
        [Description("是否锁定")]
        public bool Lock
        {
            get
            {
                return m_Locked;
            }
            set
            {
                m_Locked = value;
                // ReadOnly blocks editing but leaves the box focusable, and txt_Enter reads
                // ReadOnly to skip SelectAll; the border style is set to FixedSingle whichever
                // value is given.
                TextBox.TextBox.ReadOnly = this.m_Locked;
                TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            }
        }

		/// <summary>
		/// 获得文本框的文本内容2
		/// </summary>
        [DefaultValue("")]
        [Description("文本内容2")]
        [Category("Appearance")]
        [Bindable(false)]
        public string MyText
        {
            get
            {
                return TextBox.Text;
            }
        }  

		/// <summary>
		/// 获得文本框的文本内容
		/// </summary>
        [Bindable(false)]
        [Category("Appearance")]
        [Description("文本内容")]
        [DefaultValue("")]
        public string ControlValue
        {
            get
            {
                return TextBox.Text;
            }
            set
            {
                // The value is written and then reformatted while bNotInput is held true, so
                // neither the write nor the formatting marks the parent form as changed.
                bNotInput = true;
                TextBox.Text = value;
                //对输入的数据进行公式化
                SetTextFormat();
                bNotInput = false;
            }
        }

		/// <summary>
		/// 获得或设置文本类型
		/// </summary>
        [DefaultValue(false)]
        [Category("Appearance")]
        [Description("文本的类型")]
        [Bindable(false)]
        public bool isNumber
        {
            get
            {
                return m_bisNumber;
            }
            set
            {
                // Storing the flag reruns SetTextFormat on the current text without the bNotInput
                // guard, so a reformat that changes the text reaches ParentFormChangeCondition.
                m_bisNumber = value;
                //对输入的数据进行公式化
                SetTextFormat();
            }
        }

		/// <summary>
		/// 设置是否响应验证函数
		/// </summary>
        public bool Validation
        {
            get
            {
                return bCausesValidation;
            }
            set
            {
                bCausesValidation = value;
                // The flag is passed to the inner text box's CausesValidation property, which
                // WinForms reads when focus moves to that box.
                TextBox.CausesValidation = this.bCausesValidation;
            }
        }
        

		/// <summary>
		/// 设置数据的格式
		/// </summary>
        [Category("Appearance")]
        [DefaultValue("")]
        [Description("数据公式化")]
        [Bindable(false)]
        public string Format
        {
            get
            {
                return m_nFormat;
            }
            set
            {
                // The new format is applied at once to any existing text, under bNotInput.
                m_nFormat = value;
                //对输入的数据进行公式化
                bNotInput = true;
                SetTextFormat();
                bNotInput = false;
            }
        }

		/// <summary>
		/// 对输入的数据进行格式化
		/// </summary>
		void SetTextFormat()
		{
			// Nothing happens when no format is set or the box is empty. Date text is parsed by
			// Tools.GetDateTime and rewritten with the pattern from Tools.GetFormatText. Other
			// text is reformatted through double, and only when Tools.IsNumeric accepts it. A
			// value that cannot be parsed or formatted raises an exception that is caught below,
			// leaving the text unchanged.
			if ((m_nFormat == null) || m_nFormat.Equals("") || (TextBox.Text == null) || (TextBox.Text.Length <= 0) )
			{//如果数据类型为空,或者文本框中的数据为空,则退出
				return ;
			}
			try
			{
				if (_texttype.Trim().ToUpper().Equals("DATE"))
				{//如果是时间类型的
                    DateTime dt = Tools.GetDateTime(TextBox.Text);
                    TextBox.Text = dt.ToString(Tools.GetFormatText(m_nFormat));
				}
				else
				{
                    if(Tools.IsNumeric(TextBox.Text))
    					TextBox.Text= Convert.ToDouble(TextBox.Text).ToString(Tools.GetFormatText(m_nFormat));
				}
			}
			catch (Exception e)
			{
				e.ToString();
			}
		}
		#endregion Property


		#region GeneralOpt
		#region txt_Leave
        /// <summary>
        /// Type checks, formatting and the TextLeave event all depend on a TextLeave handler being
        /// attached; without one, this method only restores the IME mode for date fields.
        /// </summary>
        private void txt_Leave(System.Object sender, System.EventArgs e)
        {
            //如果是日期类型 则恢复输入法状态
            if (IsDateType())
            {
                // Undoes the ImeMode.Disable that txt_Enter sets for date fields.
                this.TextBox.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            }
            //如果有失去焦点的事件过程 则格式化文本后触发事件
            if (GeneralTextLeave != null)
            {
                // A Tag of the form "name:Int32" or "name:Double" has non-empty text type-checked
                // first. Example: Tag "Qty:Int32" with text "1.5" fails Convert.ToInt32, shows the
                // warning, puts focus back and raises no TextLeave; with text "12" the check
                // passes, and the text is formatted before the event is raised.
                if (this.Tag != null && this.TextBox.Text != "")
                {

                    string sTag = this.Tag.ToString();
                    string[] saTag = sTag.Split(':');
                    if (saTag.Length >= 2)
                    {
                        if (saTag.GetValue(1).ToString() == "Int32")
                        {
                            try
                            {
                                int i = Convert.ToInt32(TextBox.Text);
                            }
                            catch
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowWarning( UFIDA_Retail_Components.RES_STR_INFO_0179);
                                TextBox.Focus();
                                return;
                            }
                        }
                        else if (saTag.GetValue(1).ToString() == "Double")
                        {
                            try
                            {
                                double d =Convert.ToDouble(TextBox.Text);
                            }
                            catch
                            {
                                UFIDA.Retail.Common.RetailMessageBox.ShowWarning( UFIDA_Retail_Components.RES_STR_INFO_0179);
                                TextBox.Focus();
                                return;
                            }
                        }
                    }
                    SetTextFormat();
                    this.GeneralTextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
                    return;
                }
                else
                {
                    // Empty text or a null Tag skips the type check, but formatting and the event
                    // still follow.
                    SetTextFormat();
                    this.GeneralTextLeave(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextLeave", e));
                    return;
                }
            }
        }
        #endregion txt_Leave
        #region txt_KeyDown


        /// <summary>
        /// 屏蔽按键： 7，逗号，句号，引号
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_KeyDown(System.Object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // These four key values are stopped before anything else, so neither TextKeyDown
            // subscribers nor the Enter and Tab handling below ever see them.
            if (e.KeyValue == 55 || e.KeyValue == 188 || e.KeyValue == 190 || e.KeyValue == 222)
            {
                e.Handled = true;
                return;
            }
            // A TextKeyDown subscriber takes over the key entirely: the method returns after
            // raising it, so Enter-to-Tab, the Tab check and this control's own OnKeyDown are
            // skipped.
            if (GeneralTextKeyDown != null)
            {
                GeneralTextKeyDown(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextKeyDown", e));
                return;
            }
            // Enter becomes a Tab keystroke (Shift+Tab when Shift is held) only if ValidateText
            // passes; when it fails, ValidateText has already warned and emptied the box, and no
            // keystroke is sent.
            if (e.KeyCode == Keys.Enter && this.IsEnterGoNextControl && ValidateText())
            {//如果是回车的话则是tab 键
                SendKeys.Send((e.Shift ? "+" : "") + "{Tab}");
                //对输入的数据进行公式化
                SetTextFormat();
            }
            // Tab with text that fails ValidateText is marked handled, after ValidateText has
            // shown the warning and cleared the text.
            if (e.KeyCode == Keys.Tab && !ValidateText())
            {
                e.Handled = true;
            }
            this.OnKeyDown(e);
        }
        #endregion txt_KeyDown
        /// <summary>
        /// 父窗体改变条件
        /// </summary>
        private void ParentFormChangeCondition()
        {
            ControlHelper.SetEditFormChanged(this);
        }
        #region txt_TextChanged
        private void txt_TextChanged(System.Object sender, System.EventArgs e)
        {
            // Subscribers hear of the change first; the parent form is then marked as edited
            // unless the change is programmatic, and the text is filtered last.
            if (GeneralTextChanged != null)
                this.GeneralTextChanged(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextChanged", e));
            if (!this.bNotInput)
            {
                this.ParentFormChangeCondition();
            }
            // A character is kept only if it is not in DenyChars and, when AllowChars is set,
            // appears in it, so DenyChars wins for a character in both lists. Example: AllowChars
            // "0123456789" with typed text "12a3" leaves "123".
            if (!string.IsNullOrEmpty(DenyChars) || !string.IsNullOrEmpty(AllowChars))
            {
                StringBuilder newText = new StringBuilder();
                foreach (char c in this.TextBox.Text)
                {
                    bool denyFlag = IsDenyChar(c);
                    bool allowFlag = IsAllowChar(c);
                    if (denyFlag || !allowFlag)
                    {
                        continue;
                    }
                    newText.Append(c);
                }

                string result = newText.ToString();
                if (result != this.TextBox.Text)
                {
                    // Writing the filtered text re-enters this handler, which raises TextChanged
                    // again. bNotInput keeps that write from marking the form, and the second pass
                    // finds nothing to remove, which ends the recursion. The caret is then moved
                    // to the end of the filtered text.
                    bNotInput = true;
                    this.TextBox.Text = result;
                    this.TextBox.TextBox.SelectionStart = this.TextBox.Text.Length;
                    bNotInput = false;
                }
            }
            // The placeholder follows the new text, and the base control's TextChanged is still
            // raised through OnTextChanged.
            this.SetBackText();
            this.OnTextChanged(e);
        }

        private bool IsAllowChar(char currentChar)
        {
            // An empty AllowChars allows every character; otherwise the list is scanned for an
            // exact, case-sensitive match.
            if (string.IsNullOrEmpty(this.AllowChars))
            {
                return true;
            }
            foreach (char c in this.AllowChars)
            {
                if (currentChar == c)
                {
                    return true;
                }
            }
            return false;
        }

        private bool IsDenyChar(char currentChar)
        {
            // Linear, case-sensitive scan; an empty DenyChars denies nothing.
            foreach (char c in this.DenyChars)
            {
                if (currentChar == c)
                {
                    return true;
                }
            }
            return false;
        }
        #endregion txt_TextChanged
        #region txt_DoubleClick
        private void txt_DoubleClick(System.Object sender, System.EventArgs e)
        {
            if (GeneralTextDoubleClick != null)
                GeneralTextDoubleClick(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextDoubleClick", e));
        }
        #endregion txt_DoubleClick

        /// <summary>
		/// 对输入的值进行验证
		/// </summary>
		/// <returns>如果验证通过则返回true,否则返回false</returns>
		private bool ValidateText()
		{
			// Only a text type equal to "date" after trimming and case-folding is checked; empty
			// text and every other type pass.
			if ((this._texttype == null) || (TextBox.Text.Trim().Length <= 0))
			{//如果文本框中的数据为空或者没有设置数据类型则退出
				return true;
			}
            bool bValidate;
            switch (this._texttype.Trim().ToUpper())
			{//根据数据类型进行不同的验证
                case "DATE":
                    bValidate = false;
                    try
                    {
                        // A parsed date is rewritten as yyyy-MM-dd before its range result is
                        // acted on. Example: a date in the year 1700 parses and is reformatted,
                        // then fails the 1753-1-1 lower bound, so the warning shows and the text
                        // is cleared.
                        DateTime dt = UFIDA.Retail.Common.Tools.GetDateTime(TextBox.Text);
                        bValidate = true;
                        if (bValidate == true)
                            if (dt < Convert.ToDateTime("1753-1-1")) bValidate = false;
                        if (bValidate == true)
                            if (dt > Convert.ToDateTime("9999-12-31")) bValidate = false;
                        TextBox.Text = dt.ToString("yyyy-MM-dd");
                    }
                    catch
                    {
                        bValidate = false;
                    }

                    // On failure the box is emptied as well as warned about, so the rejected text
                    // is lost and the caller gets false.
                    if (bValidate == false)
                    {
                        UFIDA.Retail.Common.RetailMessageBox.ShowWarning(UFIDA_Retail_Components.RES_STR_INFO_0180);
                        TextBox.Text = "";
                        return false;
                    }
                    break;
                default:
                    break;
            }
            return true; 

		}
		#region txt_Validating
        private void txt_Validating(object sender, CancelEventArgs e)
        {
            // Unless AllowSpace is set, leading and trailing spaces are trimmed before subscribers
            // see the text; AllowSpace defaults to false.
            if (!this.AllowSpace)
            {
                this.TextBox.Text = this.TextBox.Text.Trim();
            }
            if (GeneralTextValidating != null)
                GeneralTextValidating(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextValidating", e));

            // A failed date check cancels validation, which in WinForms keeps focus in the text
            // box; because ValidateText has emptied it, leaving again with empty text passes.
            bool bValidate = ValidateText();
            if (bValidate == false)
            {
                e.Cancel = true;
            }
            

        }
		#endregion txt_Validating
		/// <summary>
		/// 清空文本框
		/// </summary>
		public void Clear()
		{
            // Clear empties the box under bNotInput, so it does not mark the parent form as
            // edited.
            bNotInput = true;
            this.TextBox.Text = "";
            bNotInput = false;
		}
		#region txt_Enter
        private void txt_Enter(System.Object sender, System.EventArgs e)
        {
            if (GeneralTextEnter != null)
                GeneralTextEnter(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "TextEnter", e));
            // A writable box has its whole text selected on entry, and date fields switch the IME
            // off until txt_Leave restores it.
            if (!this.TextBox.TextBox.ReadOnly)
            {
                this.TextBox.TextBox.SelectAll();
            }

            if (IsDateType())
            {
                this.TextBox.ImeMode = System.Windows.Forms.ImeMode.Disable;
            }
		}
		#endregion txt_Enter
		#region TextBoxBase_OnChangeSize
		protected override void  OnResize(EventArgs e)
		{
			base.OnResize(e);
			// Each size change reruns ResizeSelf, so the caption and text box follow the control's
			// new width and height.
			this.ResizeSelf();//调整大小
		}
		#endregion TextBoxBase_OnChangeSize
		#region txt_KeyPress
		private void txt_KeyPress(object sender, KeyPressEventArgs e)
		{
			// These five characters are dropped at the KeyPress stage, whichever key combination
			// produced them.
			if (e.KeyChar=='&'||e.KeyChar=='<'||e.KeyChar=='>'||e.KeyChar=='"' || e.KeyChar == '\'')//设置不能输入特殊字符	
			{
                e.Handled = true;
			}
		}
		#endregion txt_KeyPress
		#endregion GeneralOpt

		public void Select(int start,int length)
		{
			// Selects by character position in the inner text box, with the usual
			// TextBoxBase.Select rules for start and length.
			this.TextBox.TextBox.Select(start,length);
		}

        public void SelectText()
        {
            this.TextBox.TextBox.Select(0, this.TextBox.Text.Length);
        }











        #region IQueryControl 成员

        public string QueryValue
        {
            get
            {
                // QueryValue routes through ControlValue, so query values are formatted and do not
                // mark the form as edited.
                return this.ControlValue;
            }
            set
            {
                this.ControlValue = value;
            }
        }
        #endregion

        #region IQueryControl 成员
        String strInincludedSQL = "";
        //筛查控件保留控件
        public string InincludedSQL
        {
            get { return strInincludedSQL; }
            set { strInincludedSQL = value; }
        }

        #endregion

        #region IQueryControl 成员
        int conSpan = 1;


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

        private void TextBox_SizeChanged(object sender, EventArgs e)
        {
            // Keeps the placeholder label sized and positioned inside the inner text box when that
            // box changes size.
            this.SetBackText();
        }

        #region IFormatable 成员
        private string _denyChars = string.Empty;
        /// <summary>
        /// DenyChars is plain storage: txt_TextChanged reads it on every text change, so a new list
        /// applies from the next change onward.
        /// </summary>
        public string DenyChars
        {
            get { return _denyChars; }
            set { _denyChars = value; }
        }
        private string _allowChars = string.Empty;
        public string AllowChars
        {
            get { return _allowChars; }
            set { _allowChars = value; }
        }

        private bool _allowSpace = false;

        /// <summary>
        /// When false, txt_Validating trims the text before validating it.
        /// </summary>
        public bool AllowSpace
        {
            get { return _allowSpace; }
            set { _allowSpace = value; }
        }

        #endregion

        #region Designer generated code
        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // The ToolTip instances are created with components, so disposing it releases them
            // together with the control.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Setting Size here triggers OnResize and therefore ResizeSelf, which replaces the
        /// positions and widths given to the two children below; the caption text set here is
        /// replaced by ApplyUIText.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.lblCaption = new System.Windows.Forms.Label();
            this.toolTip1 = new System.Windows.Forms.ToolTip(components);
            this.TextBox = new UTextBox();
            this.SuspendLayout();




            // lblCaption
            this.lblCaption.AutoEllipsis = true;
            this.lblCaption.BackColor = System.Drawing.Color.Transparent;
            this.lblCaption.Font = new System.Drawing.Font("宋体", (float)10.5F);
            this.lblCaption.ForeColor = System.Drawing.SystemColors.GrayText;
            this.lblCaption.Location = new System.Drawing.Point(9, 5);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(100, 23);
            this.lblCaption.TabIndex = 1;
            this.lblCaption.Text = "标题";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;

            // TextBox
            this.TextBox.BackColor = System.Drawing.SystemColors.Window;
            this.TextBox.BorderColor = System.Drawing.Color.FromArgb(140, 166, 201);
            this.TextBox.BorderSize = 1;
            this.TextBox.ForeColor = System.Drawing.SystemColors.WindowFrame;
            this.TextBox.GotFocusBorderColor = System.Drawing.Color.FromArgb(255, 144, 0);
            this.TextBox.Location = new System.Drawing.Point(66, 5);
            this.TextBox.Name = "TextBox";
            this.TextBox.Size = new System.Drawing.Size(163, 23);
            this.TextBox.TabIndex = 0;

            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.TextBox);
            this.Controls.Add(this.lblCaption);
            this.Font = new System.Drawing.Font("宋体", (float)10.5F);
            this.Name = "UTextInfo";
            this.Size = new System.Drawing.Size(245, 35);
            this.ResumeLayout(false);
        }
        #endregion

        #region UI文本
        private void CustomApplyUIText()
        {
        }
        private void ApplyUIText()
        {
            // The caption comes from the component resources, and a later Caption assignment
            // replaces it.
            this.lblCaption.Text = UFIDA_Retail_Components.RES_STR_CONTROL_UTextInfo_lblCaption_Text;
        }
        #endregion UI文本
    }
}
