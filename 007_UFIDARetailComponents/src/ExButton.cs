/*
 * Defines a button that takes its text from a resource and its colour from the shared Style
 * instance. It keeps its width fitted to its image plus its caption, and reports clicks through
 * its own onClick event carrying a gerenalEventAgrs. Once DropDown is set, a click opens a context
 * menu built from '#'-separated entries instead, and choosing an entry raises onClick with the
 * item index added to the name. String-typed properties wrap Text, Enabled and Visible so they can
 * be set from text.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    public class ExButton : System.Windows.Forms.Button
    {  
        private string sIsClear = "1";
        System.Windows.Forms.ToolTip toolTip = new ToolTip();
        #region Code

        /// <summary>
        /// Designer variable.
        /// </summary>
        private System.ComponentModel.Container components;

        /// <summary>
        /// Create a new instance of the control.
        /// </summary>
        public ExButton()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();
            // These run after InitializeComponent, so the resource text replaces the designer's
            // "按钮控件" and SetStyle replaces the designer's SystemColors.Control background.
            ApplyUIText();
            CustomApplyUIText();
            SetStyle();
            toolTip.AutomaticDelay = 500;
            toolTip.ReshowDelay = 50;
            // The button is registered with the tooltip at once with empty text, and the ToolTips
            // setter later supplies the real text.
            toolTip.SetToolTip(this,"");
        }

        /// <summary>
        /// Disposes of the resources (other than memory) used by the control.
        /// </summary>
        /// <param name="disposing"><b>true</b> to release both managed and unmanaged resources; <b>false</b> to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.BackColor = System.Drawing.SystemColors.Control;
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.Size = new System.Drawing.Size(152, 48);     
            this.Text = "按钮控件";
            this.UseVisualStyleBackColor = false;
            this.Click += new EventHandler(btn_Click);
            this.Resize += new EventHandler(ExButton_Resize);
            this.ResumeLayout(false);

        }

        #endregion

        private void ExButton_Resize(object sender, EventArgs e)
        {         
            // Top is forced to 0 on every resize, so the button stays at the top edge of its
            // parent whatever position was set.
            this.Top = 0;
            ResizeSize();
        }

        private void ResizeSize()
        {
            // Width is recomputed only when an Image is set: image width plus measured text width
            // plus 12. Replace strips every '&', so "保存(&S)" is measured as "保存(S)".
            if (this.Image != null)
            {                
                using (Graphics gs = this.CreateGraphics())
                {
                    string tempTxt = this.Text;
                    if (this.Text.Contains("(&"))
                    {
                        tempTxt = this.Text.Replace("&","");
                    }
                    SizeF sizef= gs.MeasureString(tempTxt,this.Font);
                    this.Width = this.Image.Width + (int)sizef.Width + 12;
                }
            }
        }

        private void btn_Click(object sender, EventArgs e)
        {
            // With no ContextMenu the click goes to the onClick subscribers. With one, the menu
            // opens at (0, Height), just under the button, and no onClick is raised for the click
            // itself.
            if (this.ContextMenu == null)
            {
                if (this.dp != null)
                {
                    this.dp(this, new gerenalEventAgrs(this.Name, this.GetType().ToString(), "onClick", e));
                }
            }
            else {                
                this.ContextMenu.Show(this,new Point(0, this.Height));
            }

        }

        private void menu_Click(object sender, EventArgs e)
        {
            if (dp != null)
            {
                // The event name is the button Name followed by the zero-based position of the
                // chosen MenuItem, so the third entry of a button named btnPrint reports
                // "btnPrint2".
                dp(this, new gerenalEventAgrs(this.Name + (sender as System.Windows.Forms.MenuItem).Index.ToString(), this.GetType().ToString(), "onClick", e));
            }
        }

        private CustomEventHandler dp;
        public event CustomEventHandler onClick
        {
            add { this.dp += value; }
            remove { this.dp -= value; }
        }

        [Bindable(false)]
        [Category("Appearance")]
        [Description("按钮标题")]
        [DefaultValue("")]
        public string ControlValue
        {
            get
            {
                return this.Text;
            }
            set
            {
                this.Text = value;
            }
        }

        [Category("Appearance")]
        [Description("按钮标题")]
        [Bindable(false)]
        [DefaultValue("")]
        public string Caption
        {
            get
            {
                return this.Text;
            }
            set
            {
                this.Text = value;
                // Caption copies itself into ToolTips only while the tooltip text is empty. After
                // a non-empty ToolTips is set, later captions leave the tooltip unchanged.
                if (this.m_sToolTips == "")
                {
                    this.ToolTips = value;
                }
            }
        }

        [Bindable(false)]
        [Category("Appearance")]
        [Description("是否激活")]
        [DefaultValue("true")]
        public string EnableControl
        {
            get
            {
                return this.Enabled.ToString();
            }
            set
            {
                // bool.Parse accepts only "true" or "false" in any letter case and throws
                // FormatException for anything else, such as "1". The getter returns "True" or
                // "False".
                this.Enabled = bool.Parse(value);
            }
        }

        [Bindable(false)]
        [Category("Appearance")]
        [Description("是否显示")]
        [DefaultValue("true")]
        public string ControlVisible
        {
            get
            {
                return this.Visible.ToString();
            }
            set
            {
                this.Visible = bool.Parse(value);
            }
        }
        // 光标悬停提示内容
        private string m_sToolTips = "";
        [Bindable(false)]
        [Category("Appearance")]
        [Description("按钮的提示文本")]
        [DefaultValue("")]
        public string ToolTips
        {
            get
            {
                return this.m_sToolTips;

            }
            set
            {                
                this.m_sToolTips = value;
                // The text is written to the ToolTip component as well as the field, so the hover
                // text changes at once.
                this.toolTip.SetToolTip(this, this.m_sToolTips);    
            }
        }

        public string Isclear
        {
            get
            {
                return sIsClear;
            }
            set
            {
                this.sIsClear = value;
            }
        }

        public string MyText
        {
            get
            {
                return "";
            }
        }

        public void Clear()
        {
        }



        public string DropDown
        {
            set
            {
                // Each assignment builds a fresh ContextMenu and replaces the previous one.
                // "A#B#C" gives three items, and every item routes to menu_Click.
                ContextMenu menu = new ContextMenu();
                string[] datas = value.Split('#');
                foreach (string s in datas)
                {
                    MenuItem menuItem = new MenuItem(s, new EventHandler(menu_Click));
                    menu.MenuItems.Add( menuItem);
                }
                this.ContextMenu = menu;
            }
        }      
        #endregion

        #region 单据自定义
        private void CustomApplyUIText()
        {
        }
        #endregion

        #region   根据各语言应用程序的资源显示文本内容
        /// <summary>
        /// 根据各语言应用程序的资源显示文本内容
        /// </summary>
        private void ApplyUIText()
        {
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_ExButton_Text;
        }

        private void SetStyle()
        {
            this.BackColor = Style.Instance.ExButtonColor;
        }
        #endregion
    }
   
}
