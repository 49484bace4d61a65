/*
 * Draws one shortcut button for the compact view, set up from an XML element whose Text attribute
 * gives the caption and whose KeyText attribute gives a key hint. InitShortCut must be called
 * after construction to size the button and to decide whether it is a narrow separator. OnPaint
 * then draws the key hint over the bottom-right corner on every repaint. The source node stays
 * available through Node.
 */
using System.Windows.Forms;
using System.Xml;
using System.Drawing;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 压缩视图下的快捷键按钮
    /// </summary>
    public class UControlShortCut : Button
    {
        public UControlShortCut()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Set only by InitShortCut, for a node whose Text is a single |.
        /// </summary>
        private bool mIsSpace;
        public bool IsSpace
        {
            get { return mIsSpace; }
        }

        private string strKeyText = string.Empty;
        public string KeyText
        {
            get { return strKeyText; }
            set { strKeyText = value; }
        }

        private XmlNode mNode;
        public XmlNode Node
        {
            get { return mNode; }
            set { mNode = value; }
        }

        public void InitShortCut(XmlNode node)
        {
            mNode = node;
            // The node is read as an XmlElement. GetAttribute returns an empty string for an
            // attribute that is absent.
            XmlElement element = node as XmlElement;
            string text = element.GetAttribute("Text");
            string keyText = element.GetAttribute("KeyText");
            this.strKeyText = keyText;
            // A Text of | marks a 5-pixel flat spacer with no caption, tooltip or color. Any other
            // text becomes a 62-by-35 captioned button.
            if (text == "|")
            {
                this.Size = new System.Drawing.Size(5, 35);
                this.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
                this.mIsSpace = true;
            }
            else
            {
                this.Size = new System.Drawing.Size(62, 35);
                this.FlatStyle = System.Windows.Forms.FlatStyle.Standard;
                this.TextAlign = ContentAlignment.TopLeft;
                this.Text = text;
                this.BackColor = Color.AliceBlue;
                // The tooltip repeats the caption, so the full text shows on hover.
                this.toolTip.SetToolTip(this, text);
            }
        }

        protected override void OnPaint(System.Windows.Forms.PaintEventArgs pevent)
        {
            base.OnPaint(pevent);
            System.Drawing.Graphics g = pevent.Graphics;
            SizeF textSize = g.MeasureString(this.KeyText, this.Font);
            int x = (int)textSize.Width;
            int y = (int)textSize.Height;
            // The hint sits 2 pixels in from the right and bottom edges. For example, a 62-by-35
            // button with a hint measured at 20 by 12 draws it at (40, 21).
            System.Drawing.Point point = new System.Drawing.Point(this.Width - x - 2, this.Height - y - 2);
            // Capture is true while the mouse button holds the control down, so the hint turns red
            // on press and is blue otherwise.
            if (this.Capture)
                g.DrawString(this.KeyText, Font, new SolidBrush(Color.Red), point);
            else
                g.DrawString(this.KeyText, Font, new SolidBrush(Color.Blue), point);
        }

        private System.ComponentModel.IContainer components;
        private ToolTip toolTip;

        #region 组件设计器生成的代码
        /// <summary>
        /// components owns the tooltip, so disposing the container releases the tooltip as well.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // UControlShortCut
            // 
            this.Name = "UControlShortCut";
            this.Size = new System.Drawing.Size(65, 45);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
