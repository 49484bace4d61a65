/*
 * Shows a borderless strip of shortcut buttons built from the child nodes of one XML section, laid
 * out two rows high in a docked flow panel and split into pages. When the form is shown,
 * InitShortCutList keeps the displayable nodes, works out the page count and fills the panel with
 * the slice that starts at iCurIndex. It adds PgUp and PgDn arrows where other pages exist. The
 * arrow handlers change iCurPageIndex (PgUp also rewinds iCurIndex) before rebuilding, so
 * iCurIndex, iCurPageIndex and iCurPageItemCount carry the paging position between rebuilds.
 * Clicks on real shortcuts go to the main form's handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.RetailReceipt.Properties;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    public class FormShortCut : Form
    {
        /// <summary>
        /// Width in pixels of each normal shortcut and arrow; together with the margin it sets how
        /// many fit on one row.
        /// </summary>
        private const int iShortCutWidth = 75;
        private int iMargin = 1;

        private IContainer components = null;
        private FlowLayoutPanel flowPanel;
        /// <summary>
        /// These designer buttons only fill the panel until the first InitShortCutList call clears
        /// it.
        /// </summary>
        private KeyboardButton keyboardButton1;
        private KeyboardButton keyboardButton2;
        private KeyboardButton keyboardButton3;
        private KeyboardButton keyboardButton4;
        private KeyboardButton keyboardButton5;
        private KeyboardButton keyboardButton6;
        private KeyboardButton keyboardButton7;
        private KeyboardButton keyboardButton8;
        private KeyboardButton keyboardButton9;
        private KeyboardButton keyboardButton10;
        private KeyboardButton keyboardButton11;
        private KeyboardButton keyboardButton12;
        private KeyboardButton keyboardButton13;
        private KeyboardButton keyboardButton14;
        private KeyboardButton keyboardButton15;
        private KeyboardButton keyboardButton16;

        XmlDocument xmlDoc;
        FormRetailMain formRetailMain;

        public int iPrvPageItemCount;
        public int iCurPageItemCount;
        /// <summary>
        /// Capacity of the current page: 2n-1 on the first page, leaving one slot for PgDn, and
        /// 2n-2 on later pages, leaving slots for PgUp and PgDn.
        /// </summary>
        public int iMaxItemOnePage;
        public int iMaxCountALine;

        /// <summary>
        /// List index of the next item to show; after a page is built it points just past that
        /// page's last item.
        /// </summary>
        public int iCurIndex;
       
        public int iCurPageIndex;
        public int iMaxPages;

        /// <summary>
        /// Clones of the kept XML nodes, rebuilt on every InitShortCutList call.
        /// </summary>
        List<XmlNode> shortCutList;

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
        /// <summary>
        /// The document and main form are kept for InitShortCutList; no shortcuts are built until
        /// the Shown event.
        /// </summary>
        public FormShortCut(XmlDocument xmlDoc, FormRetailMain formRetailMain)
        {
            InitializeComponent();

            this.xmlDoc = xmlDoc;
            this.formRetailMain = formRetailMain;
        }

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
            this.flowPanel = new FlowLayoutPanel();
            this.keyboardButton1 = new KeyboardButton();
            this.keyboardButton2 = new KeyboardButton();
            this.keyboardButton3 = new KeyboardButton();
            this.keyboardButton4 = new KeyboardButton();
            this.keyboardButton5 = new KeyboardButton();
            this.keyboardButton6 = new KeyboardButton();
            this.keyboardButton7 = new KeyboardButton();
            this.keyboardButton8 = new KeyboardButton();
            this.keyboardButton9 = new KeyboardButton();
            this.keyboardButton10 = new KeyboardButton();
            this.keyboardButton11 = new KeyboardButton();
            this.keyboardButton12 = new KeyboardButton();
            this.keyboardButton13 = new KeyboardButton();
            this.keyboardButton14 = new KeyboardButton();
            this.keyboardButton15 = new KeyboardButton();
            this.keyboardButton16 = new KeyboardButton();
            this.flowPanel.SuspendLayout();
            this.SuspendLayout();

            this.flowPanel.BackColor = SystemColors.Window;
            this.flowPanel.Controls.Add(this.keyboardButton1);
            this.flowPanel.Controls.Add(this.keyboardButton2);
            this.flowPanel.Controls.Add(this.keyboardButton3);
            this.flowPanel.Controls.Add(this.keyboardButton4);
            this.flowPanel.Controls.Add(this.keyboardButton5);
            this.flowPanel.Controls.Add(this.keyboardButton6);
            this.flowPanel.Controls.Add(this.keyboardButton7);
            this.flowPanel.Controls.Add(this.keyboardButton8);
            this.flowPanel.Controls.Add(this.keyboardButton9);
            this.flowPanel.Controls.Add(this.keyboardButton10);
            this.flowPanel.Controls.Add(this.keyboardButton11);
            this.flowPanel.Controls.Add(this.keyboardButton12);
            this.flowPanel.Controls.Add(this.keyboardButton13);
            this.flowPanel.Controls.Add(this.keyboardButton14);
            this.flowPanel.Controls.Add(this.keyboardButton15);
            this.flowPanel.Controls.Add(this.keyboardButton16);
            this.flowPanel.Dock = DockStyle.Fill;
            this.flowPanel.Location = new Point(0, 0);
            this.flowPanel.Name = "flowPanel";
            this.flowPanel.Size = new Size(753, 96);
            this.flowPanel.TabIndex = 0;

            InitKeyboardButton(this.keyboardButton1, "keyboardButton1", new Point(3, 3), 0);
            InitKeyboardButton(this.keyboardButton2, "keyboardButton2", new Point(97, 3), 1);
            InitKeyboardButton(this.keyboardButton3, "keyboardButton3", new Point(191, 3), 2);
            InitKeyboardButton(this.keyboardButton4, "keyboardButton4", new Point(285, 3), 3);
            InitKeyboardButton(this.keyboardButton5, "keyboardButton5", new Point(379, 3), 4);
            InitKeyboardButton(this.keyboardButton6, "keyboardButton6", new Point(473, 3), 5);
            InitKeyboardButton(this.keyboardButton7, "keyboardButton7", new Point(567, 3), 6);
            InitKeyboardButton(this.keyboardButton8, "keyboardButton8", new Point(661, 3), 7);
            InitKeyboardButton(this.keyboardButton9, "keyboardButton9", new Point(3, 51), 8);
            InitKeyboardButton(this.keyboardButton10, "keyboardButton10", new Point(97, 51), 9);
            InitKeyboardButton(this.keyboardButton11, "keyboardButton11", new Point(191, 51), 10);
            InitKeyboardButton(this.keyboardButton12, "keyboardButton12", new Point(285, 51), 11);
            InitKeyboardButton(this.keyboardButton13, "keyboardButton13", new Point(379, 51), 12);
            InitKeyboardButton(this.keyboardButton14, "keyboardButton14", new Point(473, 51), 13);
            InitKeyboardButton(this.keyboardButton15, "keyboardButton15", new Point(567, 51), 14);
            InitKeyboardButton(this.keyboardButton16, "keyboardButton16", new Point(661, 51), 15);

            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(753, 96);
            this.Controls.Add(this.flowPanel);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "FormShortCut";
            this.Text = "FormShortCut";
            this.Shown += new EventHandler(this.FormShortCut_Shown);
            this.flowPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Gives a designer button the shared colours, bold font and 88x42 size; its text starts as
        /// its own name.
        /// </summary>
        private void InitKeyboardButton(KeyboardButton button, string name, Point location, int tabIndex)
        {
            button.AntiAlias = true;
            button.Checked = false;
            button.DefaultBorderColor = Color.FromArgb(59, 97, 156);
            button.DefaultEndColor = Color.FromArgb(154, 187, 234);
            button.DefaultStartColor = Color.FromArgb(214, 230, 251);
            button.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            button.Location = location;
            button.MouseDownEndColor = Color.FromArgb(255, 199, 131);
            button.MouseDownStartColor = Color.FromArgb(254, 151, 84);
            button.MouseEnterBorderColor = Color.FromArgb(0, 0, 128);
            button.MouseEnterEndColor = Color.FromArgb(255, 213, 152);
            button.MouseEnterStartColor = Color.FromArgb(255, 240, 197);
            button.Name = name;
            button.ShowFocusRectangle = false;
            button.Size = new Size(88, 42);
            button.TabIndex = tabIndex;
            button.Text = name;
            button.UseVisualStyleBackColor = true;
            button.VKCode = 0;
        }

        public void InitShortCutList()
        {

            // With the panel at its designer size of 753x96 and margin 1, this gives
            // (753-1)/(75+1) = 9 per row, and the row height is 96/2-4 = 44.
            iMaxCountALine = (this.flowPanel.Width - iMargin) / (iShortCutWidth + iMargin);
            int iRowHeight = this.flowPanel.Height / 2 - 4;

            XmlNode parentNode = this.xmlDoc.SelectSingleNode("Root/单据功能描述区");

            if (shortCutList == null)
            {
                shortCutList = new List<XmlNode>();
            }
            else
            {
                shortCutList.Clear();
                
            }
            XmlNode xmlNode;
            for (int i = 0; i < parentNode.ChildNodes.Count; i++)
            {
                // A child is kept only when its IsDisplay attribute reads true and
                // CommonOperator.Condition accepts it; each child must carry IsDisplay and Text
                // attributes.
                bool isDisplay = Tools.GetBoolColumnValue(parentNode.ChildNodes[i].Attributes["IsDisplay"].Value);
                bool isCondition = CommonOperator.Condition(parentNode.ChildNodes[i],true);//通过Condition控制是否显示
                if (isDisplay)
                {
                    if (isCondition)
                    {
                        shortCutList.Add(parentNode.ChildNodes[i].Clone());
                    }
                }
            }
            // The first page holds 2n-1 items and later pages 2n-2. With n=9 and 40 items:
            // (40-17)/16 = 1, plus 1 = 2, and the remainder 7 adds a third page.
            if (shortCutList.Count <= iMaxCountALine * 2 - 1)
            {
                iMaxPages = 1;
            }          
            else
            {
                iMaxPages = (shortCutList.Count - (iMaxCountALine * 2 - 1)) / ((iMaxCountALine - 1) * 2) + 1;

                if ((shortCutList.Count - (iMaxCountALine * 2 - 1)) % ((iMaxCountALine - 1) * 2) != 0)
                {
                    iMaxPages++;
                }                
            }

            if (iCurPageIndex == 0)
            {
                iMaxItemOnePage = iMaxCountALine * 2 - 1;
            }
            else
            {
                iMaxItemOnePage = iMaxCountALine * 2- 2;
            }           

            UControlShortCutNew shortCut = new UControlShortCutNew();
            this.flowPanel.VerticalScroll.LargeChange = 40;
            this.flowPanel.VerticalScroll.SmallChange = 40;

            // Removes the designer buttons or the previous page before the new one is added.
            this.flowPanel.Controls.Clear();

            // PgUp takes the first slot on every page after the first.
            if (iMaxPages > 1 && iCurPageIndex > 0)
            {
                shortCut = new UControlShortCutNew();
                shortCut.TabStop = false;
                shortCut.Margin = new Padding(iMargin);
                shortCut.KeyText = "PgUp";
                shortCut.Image = Resources.arrayShortCutLeft;
                shortCut.Click += new EventHandler(btnUp_Click);
                shortCut.Width = iShortCutWidth;
                shortCut.Height = iRowHeight;
                this.flowPanel.Controls.Add(shortCut);
            }

            int iPreIndex = iCurIndex;

            // The count from the previous build is kept before this page's count restarts at zero.
            iPrvPageItemCount = iCurPageItemCount;
            iCurPageItemCount = 0;
            for (int i = iPreIndex; i < shortCutList.Count; i++)
            {
                xmlNode = shortCutList[i];
                if (xmlNode != null)
                {
                    shortCut = new UControlShortCutNew();
                    shortCut.TabStop = false;
                    shortCut.ButtonMargin = iMargin;
                    shortCut.InitShortCut(xmlNode);
                    if (formRetailMain.FontShortCut != null)
                    {
                        shortCut.Font = formRetailMain.FontShortCut;
                    }
                    //处理分隔符
                    string text = xmlNode.Attributes["Text"].Value;
                    // A "|" entry becomes a 5-pixel separator instead of a full-width button, but
                    // it still counts as one item against the page capacity.
                    if (text.Equals("|"))
                    {
                        shortCut.Size = new Size(5, iRowHeight);
                    }
                    else
                    {
                        shortCut.Size = new System.Drawing.Size(iShortCutWidth, iRowHeight); 
                    }
                    // Only entries not flagged IsSpace forward clicks to the main form.
                    if (!shortCut.IsSpace)
                    {
                        shortCut.Click += new EventHandler(formRetailMain.myShortCut_Click);
                    }                    
                    // Stops once the capacity is reached. With a capacity of 17 starting at index
                    // 0, index 17 gives 18 > 17 and breaks, so indices 0-16 are shown and
                    // iCurIndex ends at 17.
                    if (i - iPreIndex + 1 > iMaxItemOnePage)
                    {
                        break;
                    }
                    else
                    {
                        this.flowPanel.Controls.Add(shortCut);
                    }
                    iCurIndex++;
                    iCurPageItemCount++;
                }
            }
            // PgDn fills the last slot on every page except the last.
            if (iMaxPages > 1 && iCurPageIndex < iMaxPages - 1)
            {
                shortCut = new UControlShortCutNew();
                shortCut.TabStop = false;
                shortCut.KeyText = "PgDn";
                shortCut.Image = Resources.arrayShortCutRight;
                shortCut.Margin = new Padding(iMargin);
                shortCut.Width = iShortCutWidth;
                shortCut.Height = iRowHeight;
                shortCut.Click += new EventHandler(btnDown_Click);
                this.flowPanel.Controls.Add(shortCut);
            }
        }

        /// <summary>
        /// Builds the first page once the form is shown.
        /// </summary>
        private void FormShortCut_Shown(object sender, EventArgs e)
        {
            InitShortCutList();
        }

        private void btnUp_Click(object sender, EventArgs e)
        {
            if (iCurPageIndex <= 0)
            {
                return;
            }

            iCurPageIndex--;

            // Capacity is recomputed for the page being returned to, so the rewind below can skip
            // over it.
            iMaxCountALine = (this.flowPanel.Width - iMargin) / (iShortCutWidth + iMargin);
            if (iCurPageIndex == 0)
            {
                iMaxItemOnePage = iMaxCountALine * 2 - 1;
            }
            else
            {
                iMaxItemOnePage = iMaxCountALine * 2 - 2;
            }          

            // Rewinds past the items on the page being left and a full page before it. With n=9,
            // leaving page 1 after 16 items at iCurIndex 33: 33 - (17 + 16) = 0, the start of page
            // 0.
            iCurIndex -= iMaxItemOnePage + iCurPageItemCount;

            InitShortCutList();
            // After the rebuild, focus goes back to the main form.
            formRetailMain.SetRefItemFocus();
        }

        private void btnDown_Click(object sender, EventArgs e)
        {
            if (iCurPageIndex >= iMaxPages - 1)
            {
                return;
            }

            // No rewind is needed here, since iCurIndex already points past the current page's
            // last item.
            iCurPageIndex++;
            InitShortCutList();
            formRetailMain.SetRefItemFocus();
        }
    }
}
