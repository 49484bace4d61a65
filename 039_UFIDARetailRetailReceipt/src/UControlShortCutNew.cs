/*
 * A shortcut button that carries the XML node defining its action, plus the key text and type read
 * from that node. The constructor sizes it from ShortCutStyle. InitShortCut then stores the node,
 * copies its KeyText and Type attributes into the matching properties, and applies ButtonMargin as
 * an even margin. ButtonMargin therefore has to be set before InitShortCut for the spacing to take
 * effect.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.RetailReceipt.Styles;

namespace UFIDA.Retail.RetailReceipt
{
    public class UControlShortCutNew : Components.UButton
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ToolTip toolTip;

        private ShortCutStyle shortCutStyle = new ShortCutStyle();
        private string strKeyText = string.Empty;

        private bool mIsSpace = false;

        // 指向快捷方式定义节点，File，Edit，... 请求处理～
        private XmlNode mNode = null; 
        private string strType = string.Empty;
        /// <summary>
        /// Default spacing of 1 pixel per side, read only by InitShortCut.
        /// </summary>
        private int iMargin = 1;
        /// <summary>
        /// 真实尺寸的按钮容器
        /// </summary>
        public UControlShortCutNew()
        {
            InitializeComponent();

            // Assigned after InitializeComponent, so the style's ButtonSize replaces the
            // designer's 65 by 45.
            Size = shortCutStyle.ButtonSize;

        }

        /// <summary>
        /// 按钮之间的距离
        /// </summary>
        public int ButtonMargin
        {
            get
            {
                return iMargin;
            }
            set
            {
                iMargin = value;
            }
        }

        public bool IsSpace
        {
            get
            {
                return mIsSpace;
            }
        }

        /// <summary>
        ///  快捷键的文本
        /// </summary>
        public string KeyText
        {
            get { return strKeyText; }
            set
            {
                strKeyText = value;
            }
        }

        /// <summary>
        /// 指向快捷键定义节点
        /// </summary>
        public XmlNode Node
        {
            get { return mNode; }
            set
            {
                // Assigning a node here does not refresh KeyText or Type; only InitShortCut reads
                // the attributes.
                mNode = value;
            }
        }


        /// <summary>
        /// 快捷方式的类型
        /// 分为功能按键，工具按键，模块按键
        /// </summary>
        public string Type
        {
            get { return strType; }
            set
            {
                strType = value;
            }
        }

        public void InitShortCut(XmlNode node)
        {
            mNode = node;

            // A null node, or one that is not an XmlElement, leaves element null, and the next
            // line then throws.
            XmlElement element = node as XmlElement;
            string strText = element.GetAttribute("Text");
            // GetAttribute returns an empty string for a missing attribute, so an absent KeyText
            // or Type gives empty properties, not null.
            string strKeyText = element.GetAttribute("KeyText");
            string strType = element.GetAttribute("Type");

            KeyText = strKeyText;
            Type = strType;

            // Padding(int) applies the same value to all four sides, so ButtonMargin 3 gives 3
            // pixels left, top, right and bottom.
            Margin = new System.Windows.Forms.Padding(this.iMargin);
        }

        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    // components holds the ToolTip created in InitializeComponent, so disposing it
                    // releases the tooltip too.
                    components.Dispose();
                }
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



        #endregion

        protected override void OnPaint(PaintEventArgs pevent)
        {
            base.OnPaint (pevent);
        }
    }
}
