/*
 * Shows a borderless display form with one docked text control for quantity, money and totals. The
 * constructor builds the control and keeps the given XmlDocument. InitShowText later reads colour
 * settings from that document, applies the money and quantity formats from SysPara, optionally
 * zeroes the figures and repaints. GetColorFromString turns each colour attribute, either a colour
 * name or an "R,G,B" triple, into a Color.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using System.Xml;


namespace UFIDA.Retail.RetailReceipt.Forms
{
    public class FormDisplay : System.Windows.Forms.Form
    {
        private UControlShowTextNew ucRetailInfo;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// 副屏字体控制
        /// </summary>
        private FontApplier fontManager;
        public XmlDocument xmlDoc;
        /// <summary>
        /// The document is read only when InitShowText runs, so the public field can still be
        /// replaced before then.
        /// </summary>
        public FormDisplay(XmlDocument xmlDoc)
            : base()
        {  
            this.InitializeComponent();
            this.xmlDoc = xmlDoc;  
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null) 
                    components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.ucRetailInfo = new UFIDA.Retail.RetailReceipt.UControlShowTextNew();
            this.SuspendLayout();
            // 
            // ucRetailInfo
            // 
            this.ucRetailInfo.BackColor = System.Drawing.Color.Black;
            this.ucRetailInfo.DarkColor = System.Drawing.Color.DarkGreen;
            this.ucRetailInfo.DiscountMoney = ((double)(0));
            this.ucRetailInfo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ucRetailInfo.ForeColor = System.Drawing.Color.Lime;
            this.ucRetailInfo.FormateForMoney = "#0.00";
            this.ucRetailInfo.FormateForQuantity = "#0.00";
            this.ucRetailInfo.LightColor = System.Drawing.Color.Lime;
            this.ucRetailInfo.Location = new System.Drawing.Point(0, 0);
            this.ucRetailInfo.Money = ((double)(0));
            this.ucRetailInfo.Name = "ucRetailInfo";
            this.ucRetailInfo.Quantity = ((double)(0));
            this.ucRetailInfo.Size = new System.Drawing.Size(362, 157);
            this.ucRetailInfo.TabIndex = 0;
            this.ucRetailInfo.TextFont = new System.Drawing.Font("宋体", 18F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.ucRetailInfo.TotalMoney = ((double)(0));
            // 
            // FormDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Lime;
            this.ClientSize = new System.Drawing.Size(362, 157);
            this.Controls.Add(this.ucRetailInfo);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormDisplay";
            this.Text = "FormDisplay";
            this.ResumeLayout(false);

        }
        #endregion
        //地柜显示区域
        public UControlShowTextNew UCRetailInfo
        {
            get { return this.ucRetailInfo; }
        }
        public void InitShowText(bool isSetColor)
        {
            Color colorBack = Color.Black;
            Color colorFore = Color.Lime;
            Color colorLight = Color.Lime;
            Color colorDark = Color.DarkGreen;

            try
            {

                // Any exception here is swallowed, including one from a null document or a bad
                // colour value. Colours parsed before the failure are kept, and the rest stay at
                // the defaults above.
                XmlElement xeColor = this.xmlDoc.SelectSingleNode("Root/颜色控制") as XmlElement;
                if (xeColor != null)
                {
                    colorBack = GetColorFromString(Tools.GetStringAttribute(xeColor, "BackColor"));
                    colorFore = GetColorFromString(Tools.GetStringAttribute(xeColor, "ForeColor"));
                    colorLight = GetColorFromString(Tools.GetStringAttribute(xeColor, "LightColor"));
                    colorDark = GetColorFromString(Tools.GetStringAttribute(xeColor, "DarkColor"));
                }
            }
            catch { }

            this.ucRetailInfo.FormateForMoney = SysPara.FormatMoney();
            this.ucRetailInfo.FormateForQuantity = SysPara.FormatQuantity();

            // Passing false also resets quantity and money to 0, while colours and formats are
            // applied in both cases.
            if (!isSetColor)
            {
                this.ucRetailInfo.Quantity = 0;
                this.ucRetailInfo.Money = 0;
            }

            this.ucRetailInfo.BackColor = colorBack;
            this.ucRetailInfo.ForeColor = colorFore;
            this.ucRetailInfo.LightColor = colorLight;
            this.ucRetailInfo.DarkColor = colorDark;

            this.ucRetailInfo.Refresh();

        }

        Color GetColorFromString(string colorValue)
        {
            // An empty value gives Transparent, and text without a comma is treated as a colour
            // name.
            if (colorValue.Length == 0)
            {
                return Color.Transparent;
            }
            if (colorValue.IndexOf(',') == -1)//分离出颜色名字
            {
                return Color.FromName(colorValue);
            }
            //分离出颜色数值
            string[] str = colorValue.Split(',');
            // Only exactly three parts are used: "255,0,0" gives red, while "1,2" gives
            // Transparent. A non-numeric part or a value outside 0–255 throws.
            if (str.Length == 3)
            {
                return Color.FromArgb(int.Parse(str[0]), int.Parse(str[1]), int.Parse(str[2]));
            }
            return Color.Transparent;
        }
    }
}
