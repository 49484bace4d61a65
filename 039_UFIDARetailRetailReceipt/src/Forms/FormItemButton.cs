/*
 * Builds a touch-style picker that shows item categories and items as pages of buttons drawn from
 * a two-table DataSet, and hands a chosen item to the host as XML. DSTypeItem must be set before
 * anything loads. FrmItemPickerNew_Shown, which RefreshByStyle also calls, reads button styles
 * from an XML template, sizes the panels, computes how many buttons fit on a page and then loads
 * the root category level. Category clicks go through LoadItemTypeLevel, which keeps the
 * breadcrumb row in palTop, and LoadItemType, which fills the category panel and then calls
 * LoadItem for the item panel. The quick-search box and CustomItemRange narrow the item filter,
 * and an item click queries the database for that item's sale fields and raises FillControl.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Data.SqlClient;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Components;
using UFIDA.Retail.RetailReceipt.Styles;
using UFIDA.Retail.RetailReceipt.Properties;
using UFIDA.Retail.Utility;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Common;
using UFIDA.Retail.NewComponents;
using System.Text;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    /// <summary>
    /// 商品选择器新界面
    /// </summary>
    public class FormItemButton : Form
    {
        #region 成员变量

        /// <summary>
        /// 自定义选择商品范围，例如: 
        /// [fchrCategoryID]='11' or [fchrCategoryID]='22' or [fchrCategoryID]='C'
        /// </summary>
        private string strCustomItemRange = "";

        /// <summary>
        /// 商品面板的行数 
        /// </summary>
        private int iItemRowCount = 4;

        private IContainer components;
        private Panel panel1;
        private Panel palMain;
        private FlowLayoutPanel palItem;
        private FlowLayoutPanel palItemType;
        private SplitContainer splitContainer1;
        private FlowLayoutPanel palTop;
        private Panel palQuick;
        private KeyboardButton btnQuick;
        private KeyboardButton btnClear;
        private Label labLine1;
        private TextBox txtBoxQuick;
        /// <summary>
        /// Level passed to the most recent LoadItemTypeLevel call; -1 until that method first runs.
        /// </summary>
        private int iItemTypeLevel = -1;

        /// <summary>
        /// 商品级别面板中的等级按钮
        /// </summary>
        private ArrayList btnList = new ArrayList();
        /// <summary>
        /// Button styles for the breadcrumb, item and category panels. LoadStyleFromFile overwrites
        /// their sizes, margins and fonts from the template, and the loaders read them for every
        /// button they create or reuse.
        /// </summary>
        private ButtonItemLevelStyle itemLevelStyle = new ButtonItemLevelStyle();
        private ButtonItemStyle itemStyle = new ButtonItemStyle();
        private ButtonItemTypeStyle itemTypeStyle = new ButtonItemTypeStyle();

        /// <summary>
        /// Set by btnQuick_Click while the quick-search box is shown and cleared by btnClear_Click;
        /// it is public so the host can read it.
        /// </summary>
        public bool isShowLocate;
        /// <summary>
        /// Optional host form; when it is set, btnClear_Click hands focus back to it through
        /// SetRefItemFocus.
        /// </summary>
        public FormRetail formRetail;
        private int iSplitterDistance = -1;
        /// <summary>
        /// Heights that ShowKeyBoard and HiddenKeyBoard use to trade space between the breadcrumb
        /// row and the category panel.
        /// </summary>
        private int itemLevelPalHeight = 32;
        private int itemTypePalHeight = 100;
        private int itemTypeHeight = 28;
        private int itemTypeWidth = 88;
        /// <summary>
        /// Values behind the public size properties. The margins feed the per-page counts in
        /// FrmItemPickerNew_Shown, and TempLoadItem sizes its buttons from these values, while
        /// LoadItem sizes its buttons from itemStyle.
        /// </summary>
        private int itemHeight = 48;
        private int itemWidth = 88;
        private int itemTypeMargin = 1;
        private int itemMargin = 1;
        private int iSellState;

        private BackgroundWorker backgroundWorker1;
        private PictureBox picAnimation;

        #endregion

        /// <summary>
        /// 获取或设置自定义选择商品范围，设置后禁用类别面板
        /// </summary>
        public string CustomItemRange
        {
            get
            {
                return strCustomItemRange;
            }
            set
            {
                // Runs only when the value actually changes, so assigning the same range twice
                // does not reload the panel.
                if (value != strCustomItemRange)
                {
                    strCustomItemRange = value;
                    // A non-empty range replaces category navigation. LoadItem splices it into its
                    // filter as " AND (range)", so the example above filters the item table by
                    // "1=1 AND ([fchrCategoryID]='11' or ...)". dtSource must already be set.
                    if(!string.IsNullOrEmpty(strCustomItemRange))
                    {
                        splitContainer1.Enabled = false;
                        palItemType.Enabled = false;
                        LoadItem(null, 0);
                    }
                    else
                    { 
                        // Clearing the range re-enables the category controls and restarts
                        // navigation at the root level.
                        splitContainer1.Enabled = true;
                        palItemType.Enabled = true;
                        LoadItemTypeLevel("", "", 1);
                        LoadItemType(string.Empty, 1, 0);
                    }
                }
            }
        }

        /// <summary>
        /// Raised after an item click, with args.Xml holding the item's sale fields as row XML.
        /// </summary>
        public event CustomEventHandler FillControl;

        /// <summary>
        /// Raised before an item's fields are queried; a handler that sets Cancel stops the click.
        /// </summary>
        public event CustomEventHandler SelectOpenning;

        #region Properties

        /// <summary>
        /// 获取或设置商品区显示的行数，如果行数过多超出窗体高度，则无效，取值2~8
        /// </summary>
        public int ItemRowCount
        {
            // LoadStyleFromFile may also set this from the template's Lines attribute, and
            // FrmItemPickerNew_Shown recomputes it from the item panel's height.
            get { return iItemRowCount; }
            set { iItemRowCount = value; }
        }

        public int SplitterDistance
        {
            set { iSplitterDistance = value; }
            get { return iSplitterDistance; }
        }

        public int SellState
        {
            get { return iSellState; }
            set { iSellState = value; }
        }

        public int ItemLevelPalHeight
        {
            set { itemLevelPalHeight = value; }
            get { return itemLevelPalHeight; }
        }

        public int ItemTypePalHeight
        {
            set { itemTypePalHeight = value; }
            get { return itemTypePalHeight; }
        }

        public int ItemTypeHeight
        {
            set { itemTypeHeight = value; }
            get { return itemTypeHeight; }
        }

        public int ItemTypeWidth
        {
            set { itemTypeWidth = value; }
            get { return itemTypeWidth; }
        }

        public int ItemHeight
        {
            set { itemHeight = value; }
            get { return itemHeight; }
        }

        public int ItemWidth
        {
            set { itemWidth = value; }
            get { return itemWidth; }
        }

        public int ItemTypeMargin
        {
            set { itemTypeMargin = value; }
            get { return itemTypeMargin; }
        }

        public int ItemMargin
        {
            set { itemMargin = value; }
            get { return itemMargin; }
        }

        #endregion

        private Hashtable hashItemColor = new Hashtable();

        /// <summary>
        /// 用于标记是否是窗体的第一次开启
        /// </summary>
        private bool isFirst = true;

        /// <summary>
        /// 初始化商品选择器新界面
        /// </summary>
        public FormItemButton()
        {
            // ApplyUIText has to follow InitializeComponent because it writes to buttons that the
            // designer code creates.
            InitializeComponent();
            ApplyUIText();
            // Every state color of both buttons is set to the same value, so they keep one fill on
            // hover and press instead of the gradients set in InitializeComponent.
            btnClear.DefaultStartColor = Color.FromArgb(16, 40, 110);
            btnClear.DefaultEndColor = Color.FromArgb(16, 40, 110);
            btnQuick.DefaultStartColor = Color.FromArgb(16, 40, 110);
            btnQuick.MouseDownEndColor = Color.FromArgb(16, 40, 110);
            btnQuick.MouseDownStartColor = Color.FromArgb(16, 40, 110);
            btnQuick.MouseEnterEndColor = Color.FromArgb(16, 40, 110);
            btnQuick.MouseEnterStartColor = Color.FromArgb(16, 40, 110);
            btnClear.MouseDownEndColor = Color.FromArgb(16, 40, 110);
            btnClear.MouseDownStartColor = Color.FromArgb(16, 40, 110);
            btnClear.MouseEnterEndColor = Color.FromArgb(16, 40, 110);
            btnClear.MouseEnterStartColor = Color.FromArgb(16, 40, 110);
            btnQuick.DefaultEndColor = Color.FromArgb(16, 40, 110);
            

            // Makes the item panel scroll once it is smaller than a single item button.
            palItem.AutoScrollMinSize = new System.Drawing.Size(ItemWidth, ItemHeight);

            // GotFocus opens the on-screen keyboard when the touch-panel parameter is on.
            txtBoxQuick.LostFocus += new EventHandler(txtBoxQuick_LostFocus);
            txtBoxQuick.GotFocus += new EventHandler(txtBoxQuick_GotFocus);

            
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Docked controls are laid out from the last one added: splitContainer1 takes the top
        /// first, palItemType docks below it, and palItem fills the rest. This gives the Y
        /// positions 0, 52 and 104 seen below.
        /// </summary>
        private void InitializeComponent()
        {
            this.panel1 = new Panel();
            this.palMain = new Panel();
            this.palItem = new FlowLayoutPanel();
            this.palItemType = new FlowLayoutPanel();
            this.splitContainer1 = new SplitContainer();
            this.palTop = new FlowLayoutPanel();
            this.palQuick = new Panel();
            this.btnQuick = new KeyboardButton();
            this.btnClear = new KeyboardButton();
            this.labLine1 = new Label();
            this.txtBoxQuick = new TextBox();
            this.backgroundWorker1 = new BackgroundWorker();
            this.panel1.SuspendLayout();
            this.palMain.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.palQuick.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.palMain);
            this.panel1.Dock = DockStyle.Fill;
            this.panel1.Location = new Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new Size(812, 431);
            this.panel1.TabIndex = 1;
            // 
            // palMain
            // 
            this.palMain.BorderStyle = BorderStyle.FixedSingle;
            this.palMain.Controls.Add(this.palItem);
            this.palMain.Controls.Add(this.palItemType);
            this.palMain.Controls.Add(this.splitContainer1);
            this.palMain.Dock = DockStyle.Fill;
            this.palMain.Location = new Point(0, 0);
            this.palMain.Name = "palMain";
            this.palMain.Size = new Size(812, 431);
            this.palMain.TabIndex = 3;
            // 
            // palItem
            // 
            this.palItem.AutoScroll = true;
            this.palItem.BackColor = Color.WhiteSmoke;
            this.palItem.BorderStyle = BorderStyle.FixedSingle;
            this.palItem.Dock = DockStyle.Fill;
            this.palItem.Location = new Point(0, 104);
            this.palItem.MinimumSize = new Size(2, 27);
            this.palItem.Name = "palItem";
            this.palItem.Size = new Size(810, 325);
            this.palItem.TabIndex = 5;
            // 
            // palItemType
            // 
            this.palItemType.AutoScroll = true;
            this.palItemType.BackColor = Color.WhiteSmoke;
            this.palItemType.BorderStyle = BorderStyle.FixedSingle;
            this.palItemType.Dock = DockStyle.Top;
            this.palItemType.Location = new Point(0, 52);
            this.palItemType.MinimumSize = new Size(2, 27);
            this.palItemType.Name = "palItemType";
            this.palItemType.Size = new Size(810, 52);
            this.palItemType.TabIndex = 4;
            // 
            // splitContainer1
            // 
            this.splitContainer1.BackColor = Color.Gainsboro;
            this.splitContainer1.BorderStyle = BorderStyle.FixedSingle;
            this.splitContainer1.Dock = DockStyle.Top;
            this.splitContainer1.Location = new Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Panel1.Controls.Add(this.palTop);
            this.splitContainer1.Panel2.Controls.Add(this.palQuick);
            this.splitContainer1.Size = new Size(810, 52);
            this.splitContainer1.SplitterDistance = 351;
            this.splitContainer1.TabIndex = 3;
            // 
            // palTop
            // 
            this.palTop.BackColor = Color.Gainsboro;
            this.palTop.Dock = DockStyle.Fill;
            this.palTop.Location = new Point(0, 0);
            this.palTop.Name = "palTop";
            this.palTop.Size = new Size(349, 50);
            this.palTop.TabIndex = 3;
            // 
            // palQuick
            // 
            this.palQuick.Controls.Add(this.btnQuick);
            this.palQuick.Controls.Add(this.btnClear);
            this.palQuick.Controls.Add(this.labLine1);
            this.palQuick.Controls.Add(this.txtBoxQuick);
            this.palQuick.Dock = DockStyle.Right;
            this.palQuick.Location = new Point(-33, 0);
            this.palQuick.Name = "palQuick";
            this.palQuick.Size = new Size(486, 50);
            this.palQuick.TabIndex = 2;
            // 
            // btnQuick
            // 
            this.btnQuick.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.btnQuick.AntiAlias = true;
            this.btnQuick.BackgroundImageLayout = ImageLayout.Stretch;
            this.btnQuick.Checked = false;
            this.btnQuick.DefaultBorderColor = Color.FromArgb(59, 97, 156);
            this.btnQuick.DefaultEndColor = Color.Navy;
            this.btnQuick.DefaultStartColor = Color.Navy;
            this.btnQuick.FlatStyle = FlatStyle.Popup;
            this.btnQuick.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.btnQuick.ForeColor = SystemColors.ActiveCaptionText;
            this.btnQuick.Location = new Point(296, 8);
            this.btnQuick.MouseDownEndColor = Color.FromArgb(255, 199, 131);
            this.btnQuick.MouseDownStartColor = Color.FromArgb(254, 151, 84);
            this.btnQuick.MouseEnterBorderColor = Color.FromArgb(0, 0, 128);
            this.btnQuick.MouseEnterEndColor = Color.FromArgb(255, 213, 152);
            this.btnQuick.MouseEnterStartColor = Color.FromArgb(255, 240, 197);
            this.btnQuick.Name = "btnQuick";
            this.btnQuick.ShowFocusRectangle = true;
            this.btnQuick.Size = new Size(88, 35);
            this.btnQuick.TabIndex = 0;
            this.btnQuick.TabStop = false;
            this.btnQuick.Text = "定位查找";
            this.btnQuick.UseVisualStyleBackColor = true;
            this.btnQuick.VKCode = ((short)(0));
            this.btnQuick.Click += new EventHandler(this.btnQuick_Click);
            // 
            // btnClear
            // 
            this.btnClear.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.btnClear.AntiAlias = true;
            this.btnClear.Checked = false;
            this.btnClear.DefaultBorderColor = Color.FromArgb(59, 97, 156);
            this.btnClear.DefaultEndColor = Color.Navy;
            this.btnClear.DefaultStartColor = Color.Navy;
            this.btnClear.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.btnClear.ForeColor = SystemColors.ActiveCaptionText;
            this.btnClear.Location = new Point(390, 8);
            this.btnClear.MouseDownEndColor = Color.FromArgb(255, 199, 131);
            this.btnClear.MouseDownStartColor = Color.FromArgb(254, 151, 84);
            this.btnClear.MouseEnterBorderColor = Color.FromArgb(0, 0, 128);
            this.btnClear.MouseEnterEndColor = Color.FromArgb(255, 213, 152);
            this.btnClear.MouseEnterStartColor = Color.FromArgb(255, 240, 197);
            this.btnClear.Name = "btnClear";
            this.btnClear.ShowFocusRectangle = true;
            this.btnClear.Size = new Size(88, 35);
            this.btnClear.TabIndex = 0;
            this.btnClear.TabStop = false;
            this.btnClear.Text = "关闭";
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.VKCode = ((short)(0));
            this.btnClear.Click += new EventHandler(this.btnClear_Click);
            // 
            // labLine1
            // 
            this.labLine1.BorderStyle = BorderStyle.Fixed3D;
            this.labLine1.Location = new Point(0, 0);
            this.labLine1.Name = "labLine1";
            this.labLine1.Size = new Size(460, 2);
            this.labLine1.TabIndex = 19;
            // 
            // txtBoxQuick
            // 
            this.txtBoxQuick.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.txtBoxQuick.Font = new Font("宋体", 14.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
            this.txtBoxQuick.Location = new Point(55, 12);
            this.txtBoxQuick.Name = "txtBoxQuick";
            this.txtBoxQuick.Size = new Size(235, 29);
            this.txtBoxQuick.TabIndex = 20;
            this.txtBoxQuick.Visible = false;
            this.txtBoxQuick.TextChanged += new EventHandler(this.txtBoxQuick_TextChanged);
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            // 
            // FormItemButton
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(812, 431);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "FormItemButton";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "FormItemButton";
            this.panel1.ResumeLayout(false);
            this.palMain.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.palQuick.ResumeLayout(false);
            this.palQuick.PerformLayout();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// 获取被隐藏的商品类别按钮
        /// </summary>
        /// <returns></returns>
        private int GetPalTopHiddenControlsCount()
        {
            // Counts the breadcrumb buttons that LoadItemTypeLevel has collapsed behind the ".."
            // marker.
            int iCount = 0;
            foreach (Control c in palTop.Controls)
            {
                if (!c.Visible)
                {
                    iCount++;
                }
            }
            return iCount;
        }

        /// <summary>
        /// 从指定级别中加载商品类别
        /// </summary>
        /// <param name="strItemType">类别ID</param>
        /// <param name="iLevel">级别</param>
        private void LoadItemTypeLevel(string strItemType, string strItemTypeName,int iLevel)
        {
            // Captions come from button tags: an empty name becomes the root caption, and a
            // trailing ">>" is cut off.
            if (string.IsNullOrEmpty(strItemTypeName))
            {
                strItemTypeName = "根级";
            }
            else if (strItemTypeName.EndsWith(">>"))
            {
                strItemTypeName = strItemTypeName.Substring(0, strItemTypeName.Length - 2);
            }
            // A click on the ".." marker, which never sits in the last position, moves up one
            // level by dropping the last button instead of adding one.
            if (palTop.Controls.Count > iLevel && palTop.Controls[iLevel - 1].Text == "..")
            {
                btnList.RemoveAt(btnList.Count - 1);
            }
            else
            {
                // Any other click cuts the trail to iLevel - 1 buttons and appends a new button
                // for this level, so picking an earlier breadcrumb drops every deeper one.
                // Example: with [root, A, B], a click on A's button (level 2) keeps [root] and
                // appends A again.
                for (int k = btnList.Count - 1; k >= iLevel - 1; k--)
                {
                    btnList.RemoveAt(k);
                }
                KeyboardButton btnLevel = new KeyboardButton();
                btnLevel.DefaultStartColor = Color.Transparent;
                btnLevel.DefaultEndColor = Color.Transparent;
                btnLevel.Size = new Size(itemLevelStyle.ButtonWidth, itemLevelStyle.ButtonHeight);
                btnLevel.Font = itemLevelStyle.ButtonFont;
                btnLevel.Margin = new Padding(itemLevelStyle.Margin);

                btnLevel.Text = string.Format("{0}", strItemTypeName);

                btnLevel.TextAlign = ContentAlignment.MiddleLeft;
                btnLevel.FlatStyle = FlatStyle.Popup;
                btnLevel.BackgroundImage = Resources.btnItemLevel;
                btnLevel.BackgroundImageLayout = ImageLayout.Stretch;

                // Tag layout shared with the category buttons is type id | level | page offset |
                // caption; btnItemType_Click splits it on '|'.
                btnLevel.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, 0, btnLevel.Text);
                btnLevel.Click += new EventHandler(btnItemType_Click);
                btnList.Add(btnLevel);
            }

            // palTop is rebuilt from btnList, which holds the buttons in level order, with index 0
            // for level 1.
            palTop.Controls.Clear();
            palTop.Controls.AddRange((Button[])btnList.ToArray(typeof(Button)));
            // Number of buttons beyond iItemTypeLineCount, the category panel's per-row count,
            // that have to be collapsed.
            int iCount = btnList.Count - iItemTypeLineCount;
            // First, every non-root button gets back its own caption (field 3 of its tag) and is
            // made visible again, which undoes the previous collapse.
            for (int i = 1; i < palTop.Controls.Count; i++)
            {
                if (palTop.Controls[i].Text == "..")
                {
                    palTop.Controls[i].Text = palTop.Controls[i].Tag.ToString().Split('|')[3];
                }
                if (!palTop.Controls[i].Visible)
                {
                    palTop.Controls[i].Visible = true;
                }
            }
            // The oldest non-root buttons are hidden and the next one is relabelled ".."; the root
            // button at index 0 always stays. Example: with 4 per row and 6 buttons, iCount is 2,
            // so indexes 1 and 2 are hidden and index 3 shows "..".
            if (iCount > 0)
            {
                for (int i = 0; i < iCount; i++)
                {
                    palTop.Controls[i + 1].Visible = false;
                }
                palTop.Controls[iCount + 1].Text = "..";
            }
            else
            {
                for (int i = 1; i < palTop.Controls.Count; i++)
                {
                    if (!palTop.Controls[i].Visible)
                    {
                        palTop.Controls[i].Visible = true;

                        if (palTop.Controls[i + 1].Text == "..")
                        {
                            palTop.Controls[i + 1].Text = palTop.Controls[i + 1].Tag.ToString().Split('|')[3];
                        }
                    }
                }
            }
            iItemTypeLevel = iLevel;
        }

        /// <summary>
        /// 从指定级别中加载商品类别
        /// </summary>
        /// <param name="strItemType">类别ID</param>
        /// <param name="iLevel">级别</param>
        /// <param name="iPrevCount">上一级的偏移数量</param>
        private void LoadItemType(string strItemType, int iLevel, int iPrevCount)
        {
            // Clearing the search box raises TextChanged if it held text, which reloads items once
            // before the LoadItem call at the end.
            txtBoxQuick.Text = string.Empty;

            // Selects rows of Tables[0] at this level whose type id starts with the parent id; an
            // empty parent matches every row of the level.
            string strFilter = string.Format("fintLevel={0}", iLevel);
            if (!string.IsNullOrEmpty(strItemType))
            {
                strFilter += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
            }
            System.Data.DataRow[] drs = dtSource.Tables[0].Select(strFilter);
            ArrayList list = new ArrayList();
            // When no row matches, the panel keeps its current category buttons, and only the item
            // panel is reloaded.
            if (drs.Length > 0)
            {
                // A page has iItemTypePageCount slots. One slot goes to a left arrow when the
                // offset is past the start, and one to a right arrow when more rows remain than
                // the slots left. Example: 10 slots, 25 rows, offset 9: the left arrow leaves 9
                // slots, 16 > 9 adds a right arrow and leaves 8, rows 9 to 16 show, right points
                // to 17 and left to 1.
                blItemTypeLeft = false;
                blItemTypeRight = false;
                int iCount = iItemTypePageCount;
                palItemType.Controls.Clear();
                if (iPrevCount > 0)
                {
                    blItemTypeLeft = true;
                    iCount -= 1;
                }
                if (drs.Length - iPrevCount > iCount)
                {
                    blItemTypeRight = true;
                    iCount -= 1;
                }
                if (blItemTypeLeft)
                {
                    KeyboardButton btnLeft = new KeyboardButton();
                    btnLeft.DefaultStartColor = Color.White;
                    btnLeft.DefaultEndColor = Color.DimGray;
                    btnLeft.Margin = new Padding(this.itemTypeStyle.Margin);
                    btnLeft.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btnLeft.Font = this.itemTypeStyle.ButtonFont;
                    btnLeft.Image = Resources.arrayItemLeft;
                    // The arrow keeps the parent id and level, so a click reloads the same level
                    // at an earlier offset.
                    btnLeft.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount - iCount, btnLeft.Text);
                    btnLeft.Click += new EventHandler(btnItemType_Click);
                    list.Add(btnLeft);
                }

                for (int i = iPrevCount; i < drs.Length && i < (iPrevCount + iCount); i++)
                {
                    System.Data.DataRow dr = drs[i];
                    KeyboardButton btnItemType = new KeyboardButton();
                    btnItemType.DefaultStartColor = itemTypeStyle.DefaultStartColor;
                    btnItemType.DefaultEndColor = itemTypeStyle.DefaultEndColor;
                    btnItemType.Font = itemTypeStyle.ButtonFont;
                    btnItemType.Margin = new Padding(itemTypeStyle.Margin);
                    btnItemType.Size = new Size(itemTypeStyle.ButtonWidth, itemTypeStyle.ButtonHeight);
                    btnItemType.Text = dr["fchrItemTypeName"].ToString();
                    // A category button points one level down with offset 0, so a click on it
                    // shows that category's children.
                    btnItemType.Tag = string.Format("{0}|{1}|{2}|{3}", dr["fchrItemType"], iLevel + 1, 0,btnItemType.Text);
                    btnItemType.Click += new EventHandler(btnItemType_Click);
                    list.Add(btnItemType);
                }
                if (blItemTypeRight)
                {
                    KeyboardButton btnRight = new KeyboardButton();
                    btnRight.DefaultStartColor = Color.White;
                    btnRight.DefaultEndColor = Color.DimGray;
                    btnRight.Margin = new Padding(this.itemTypeStyle.Margin);
                    btnRight.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btnRight.Font = this.itemTypeStyle.ButtonFont;
                    // 右向箭头
                    btnRight.Image = Resources.arrayItemRight;
                    btnRight.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount + iCount,btnRight.Text);
                    btnRight.Click += new EventHandler(btnItemType_Click);
                    list.Add(btnRight);
                }
            }
            // LoadItem always follows and shows the first page of items under strItemType.
            palItemType.Controls.AddRange((Button[])list.ToArray(typeof(Button)));
            LoadItem(strItemType, 0);
        }

        /// <summary>
        /// 加载指定类别商品
        /// </summary>
        /// <param name="strItemType">类别ID</param>
        /// <param name="iPrevCount">上一级的偏移数量</param>
        private void LoadItem(string strItemType, int iPrevCount)
        {
            // Offsets below zero from arrow tags are clamped to the first page.
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            string strFilter = "1=1";
            // A custom range replaces both the category prefix and the quick-search filter.
            if (string.IsNullOrEmpty(strCustomItemRange))
            {
                if (!string.IsNullOrEmpty(strItemType))
                {
                    strFilter += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
                }
                if (!string.IsNullOrEmpty(txtBoxQuick.Text))
                {
                    // The search text must be a prefix of fchrPYCode, fchrAddCode or fchrItemCode;
                    // txtBoxQuick_TextChanged removes '*', quote and '?' before the text gets
                    // here.
                    strFilter += string.Format(" AND (fchrPYCode LIKE '{0}%' OR fchrAddCode LIKE '{0}%' OR  fchrItemCode LIKE '{0}%')", txtBoxQuick.Text);
                }
            }
            else
            {
                strFilter += string.Format(" AND ({0})", strCustomItemRange);
            }

            System.Data.DataRow[] drs = dtSource.Tables[1].Select(strFilter);
            if (drs.Length > 0)
            {
                ArrayList list = new ArrayList();
                blItemLeft = false;
                blItemRight = false;
                // Slots are reserved for arrows the same way as in LoadItemType, but based on
                // iItemPageCount.
                int iCount = iItemPageCount;
                if (iPrevCount > 0)
                {
                    blItemLeft = true;
                    iCount -= 1;
                }
                if (drs.Length - iPrevCount > iCount)
                {
                    blItemRight = true;
                    iCount -= 1;
                }
                if (blItemLeft)
                {
                    KeyboardButton btnLeft = new KeyboardButton();
                    btnLeft.DefaultStartColor = Color.White;
                    btnLeft.DefaultEndColor = Color.DimGray;
                    btnLeft.Margin = new Padding(this.itemStyle.Margin);
                    btnLeft.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                    btnLeft.Font = this.itemStyle.ButtonFont;
                    btnLeft.Image = Resources.arrayItemLeft;
                    // An offset of 1 is sent back as 0 because the first page has no left arrow
                    // and so holds one more item. Example: with 10 slots, the first page shows 9
                    // items and a right arrow to offset 9. That page has both arrows and 8 items,
                    // and its left arrow computes 9 - 8 = 1, which becomes 0.
                    int iPage = iPrevCount - iCount;
                    if (iPage == 1)
                    {
                        iPage--;
                    }
                    // Arrow tags hold "type id|offset", while item tags hold only the item id; the
                    // color pass and the reuse code below tell the two kinds apart this way.
                    btnLeft.Tag = string.Format("{0}|{1}", strItemType, iPage);
                    btnLeft.Click += new EventHandler(btnItemPage_Click);
                    list.Add(btnLeft);
                }
                int i = 0;
                for (int j = iPrevCount; j < drs.Length && j < (iPrevCount + iCount); j++)
                {
                    i++;

                    System.Data.DataRow dr = drs[j];
                    KeyboardButton btnItem = new KeyboardButton();
                    btnItem.Margin = new Padding(itemStyle.Margin);
                    btnItem.Size = new Size(itemStyle.ButtonWidth, itemStyle.ButtonHeight);
                    btnItem.Font = itemStyle.ButtonFont;
                    btnItem.DefaultStartColor = itemStyle.DefaultStartColor;
                    btnItem.DefaultEndColor = itemStyle.DefaultEndColor;
                    btnItem.Text = dr["fchrItemName"].ToString();
                    btnItem.Tag = dr["fchrItemID"].ToString();
                    btnItem.Click += new EventHandler(btnItem_Click);
                    list.Add(btnItem);
                }
                if (blItemRight)
                {
                    KeyboardButton btnRight = new KeyboardButton();
                    btnRight.DefaultStartColor = Color.White;
                    btnRight.DefaultEndColor = Color.DimGray;
                    btnRight.Margin = new Padding(this.itemStyle.Margin);
                    btnRight.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                    btnRight.Font = this.itemStyle.ButtonFont;
                    // 右向箭头
                    btnRight.Image = Resources.arrayItemRight;
                    btnRight.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iCount);
                    btnRight.Click += new EventHandler(btnItemPage_Click);
                    list.Add(btnRight);
                }
                // strSampleId lives outside the loop, so an item whose id does not match exactly
                // one row gets the color of the previous matched item's type.
                string strSampleId = "";
                for (int k = 0; k < list.Count; k++ )
                {
                   
                    KeyboardButton ctlNew = new KeyboardButton();
                    KeyboardButton ctlSource = list[k] as KeyboardButton;
                    string strInfo = ctlSource.Tag.ToString();
                    // Only item buttons, whose tags have no '|', get a color from their type
                    // through ButtonItemStyle.GetNewColor2; arrow buttons keep white and dim gray.
                    if (strInfo.IndexOf('|') == -1)
                    {
                        System.Data.DataRow[] rows;
                        if (string.IsNullOrEmpty(strInfo) == false)
                        {
                            rows = dtSource.Tables[1].Select(" fchrItemID='" + strInfo + "'");
                            if (rows != null && rows.Length == 1)
                            {
                                strSampleId = rows[0]["fchrItemType"].ToString();
                            }
                        }
                        Color c2Color = ButtonItemStyle.GetNewColor2(strSampleId);
                        ctlSource.DefaultStartColor = c2Color;
                        ctlSource.DefaultEndColor = c2Color;
                    }
                    

                    // Existing buttons in palItem are reused by position, and new ones are added
                    // only when this page needs more buttons than the panel already holds.
                    if (k > palItem.Controls.Count - 1)
                    {
                        palItem.Controls.Add(ctlSource);
                    }
                    else
                    {
                        //修改属性
                        ctlNew = palItem.Controls[k] as KeyboardButton;

                        ctlNew.Visible = true;
                        ctlNew.Text = ctlSource.Text;
                        ctlNew.DefaultStartColor = ctlSource.DefaultStartColor;
                        ctlNew.DefaultEndColor = ctlSource.DefaultEndColor;
                        ctlNew.Margin = new Padding(itemStyle.Margin);
                        ctlNew.Size = new Size(itemStyle.ButtonWidth, itemStyle.ButtonHeight);
                        ctlNew.Font = itemStyle.ButtonFont;
                        ctlNew.Image = ctlSource.Image;
                        ctlNew.Tag = ctlSource.Tag;
                        // Both handlers are detached before one is attached, so a reused button
                        // never fires twice or keeps its old role; removing a handler that is not
                        // attached has no effect.
                        ctlNew.Click -= new EventHandler(btnItemPage_Click);
                        ctlNew.Click -= new EventHandler(btnItem_Click);

                        // Only arrow buttons carry an image, so the image decides which handler a
                        // reused button gets.
                        if (ctlNew.Image != null)
                        {
                            //分页
                            ctlNew.Click += new EventHandler(btnItemPage_Click);
                        }
                        else
                        {
                            //商品
                            ctlNew.Click += new EventHandler(btnItem_Click);
                        }
                    }
                }
                // Leftover buttons from a longer earlier page are hidden rather than removed, so
                // they can be reused later.
                for (int k = palItem.Controls.Count - 1; k > list.Count - 1; k-- )
                {
                    palItem.Controls[k].Visible = false;
                }
                // The current category is kept here for txtBoxQuick_TextChanged, which reloads it
                // from offset 0.
                palItem.Tag = strItemType;
            }
            else
            {
                // When nothing matches, every item button is removed, so the next load creates
                // fresh ones.
                palItem.Controls.Clear();
            }
        }

        /// <summary>
        /// 加载指定类别商品
        /// </summary>
        /// <param name="strItemType">类别ID</param>
        /// <param name="iPrevCount">上一级的偏移数量</param>
        private void TempLoadItem(string strItemType, int iPrevCount)
        {
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            // Builds plain Button pages with "<<" and ">>" text arrows and rebuilds palItem from
            // scratch each time; it searches only fchrPYCode and does not consult CustomItemRange.
            string strFilter = "1=1";
            if (!string.IsNullOrEmpty(strItemType))
            {
                strFilter += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
            }
            if (!string.IsNullOrEmpty(txtBoxQuick.Text))
            {
                strFilter += string.Format(" AND (fchrPYCode LIKE '{0}%')", txtBoxQuick.Text);
            }

            System.Data.DataRow[] drs = dtSource.Tables[1].Select(strFilter);
            if (drs.Length > 0)
            {
                ArrayList list = new ArrayList();
                blItemLeft = false;
                blItemRight = false;
                int iCount = iItemPageCount;
                palItem.Controls.Clear();
                if (iPrevCount > 0)
                {
                    blItemLeft = true;
                    iCount -= 1;
                }
                if (drs.Length - iPrevCount > iCount)
                {
                    blItemRight = true;
                    iCount -= 1;
                }
                if (blItemLeft)
                {
                    Button btnPageLeft = new Button();
                    btnPageLeft.Margin = new Padding(ItemMargin);
                    btnPageLeft.Size = new Size(ItemWidth, ItemHeight);
                    btnPageLeft.Text = "<<";
                    btnPageLeft.Tag = string.Format("{0}|{1}", strItemType, iPrevCount - iCount);
                    btnPageLeft.Click += new EventHandler(btnItemPage_Click);
                    list.Add(btnPageLeft);
                }
                for (int i = iPrevCount; i < drs.Length && i < (iPrevCount + iCount); i++)
                {
                    System.Data.DataRow dr = drs[i];
                    Button btnItem = new Button();
                    btnItem.Margin = new Padding(ItemMargin);
                    btnItem.Size = new Size(ItemWidth, ItemHeight);
                    btnItem.Text = dr["fchrItemName"].ToString();
                    btnItem.Tag = dr["fchrItemID"].ToString();
                    btnItem.Click += new EventHandler(btnItem_Click);
                    list.Add(btnItem);
                }
                if (blItemRight)
                {
                    Button btnPageRight = new Button();
                    btnPageRight.Margin = new Padding(ItemMargin);
                    btnPageRight.Size = new Size(ItemWidth, ItemHeight);

                    btnPageRight.Text = ">>";
                    btnPageRight.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iCount);
                    btnPageRight.Click += new EventHandler(btnItemPage_Click);
                    list.Add(btnPageRight);
                }
                palItem.Controls.AddRange((Button[])list.ToArray(typeof(Button)));
                palItem.Tag = strItemType;
            }
            else
            {
                palItem.Controls.Clear();
            }
        }

        /// <summary>
        /// 类别按钮单击事件
        /// </summary>
        private void btnItemType_Click(object sender, EventArgs e)
        {
            // Category, arrow and breadcrumb buttons share the four-field tag, so this one handler
            // serves them all: it updates the breadcrumb row first and then the category panel.
            string strTag = ((Button)sender).Tag.ToString();
            string[] param = strTag.Split('|');
            LoadItemTypeLevel(param[0], param[3], int.Parse(param[1]));
            // After a ".." click, the trail has lost its last button, so the category panel loads
            // from the tag of the button before the new last one.
            if (((Button)sender).Text == "..")
            {
                strTag = palTop.Controls[palTop.Controls.Count - 2].Tag.ToString();
                param = strTag.Split('|');
            }
            LoadItemType(param[0], int.Parse(param[1]), int.Parse(param[2]));
        }

        /// <summary>
        /// 商品分页按钮单击事件
        /// </summary>
        private void btnItemPage_Click(object sender, EventArgs e)
        {
            string strTag = ((Button)sender).Tag.ToString();
            string[] param = strTag.Split('|');
            // The tag is "type id|offset" from an arrow button.
            LoadItem(param[0], int.Parse(param[1]));
        }

        /// <summary>
        /// 类别商品选择器载入事件
        /// </summary>
        private void ItemPicker_Load(object sender, EventArgs e)
        {
            DoubleBuffered = true;
        }

        /// <summary>
        /// 商品类别资源集 
        /// </summary>
        public System.Data.DataSet DSTypeItem
        {
            // Tables[0] holds categories (fintLevel, fchrItemType, fchrItemTypeName), and
            // Tables[1] holds items (fchrItemID, fchrItemName, fchrItemType and the code columns
            // LoadItem searches).
            set
            {
                dtSource = value;
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// 商品按钮单击事件
        /// </summary>
        private void btnItem_Click(object sender, EventArgs e)
        {
            gerenalEventAgrs args;
            args = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "SelectFormOpenning", e);
            // Handlers of SelectOpenning share this args object and can veto the click by setting
            // Cancel.
            if (SelectOpenning != null)
            {
                SelectOpenning(sender, args);
                if (args.Cancel)
                {
                    return;
                }
            }
            Button button = sender as Button;

            #region 根据商品ID，取商品开窗需要的字段及值

            // Item button tags hold only the item id.
            string strItemId = button.Tag.ToString();
            args = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", e);

            string destinationColumn = string.Empty;
            // Returns two result sets for the "ItemForSale" reference: Tables[0] names the source
            // table, and Tables[1] lists the fields and the aliases used for them.
            string sqlCmd = string.Format("SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK)  WHERE fchrReferName='{0}'", "ItemForSale");

            using (SqlConnection dbConn = new SqlConnection(strConn))
            {
                DataSet dataSet = SqlAccess.ExecuteDataset(dbConn, CommandType.Text, sqlCmd);
                StringBuilder selList = new StringBuilder();
                // destinationColumn starts empty and becomes "," after the first field, so the
                // list reads "f1 AS D1,f2 AS D2" with no leading comma.
                foreach (DataRow drField in dataSet.Tables[1].Rows)
                {
                    selList.AppendFormat("{0}{1} AS {2}", destinationColumn, drField["fchrFieldName"], drField["fchrDescription"]);
                    if (destinationColumn == string.Empty)
                        destinationColumn = ",";
                }
                // Needs at least one ReferSet row for the table name and at least one field row
                // for the select list; the item id goes in as a parameter.
                sqlCmd = string.Format("SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemID=@ItemID", selList, dataSet.Tables[0].Rows[0]["fchrTableName"]);
                DataSet ds = new DataSet("Root");
                using (SqlCommand command = new SqlCommand(sqlCmd, dbConn))
                {
                    command.Parameters.AddWithValue("@ItemID", strItemId);
                    using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                    {
                        adapter.Fill(ds, "Root");
                    }
                }
                string xml = ds.GetXml();
                // A DataSet and a table both named Root produce XML shaped like
                // <Root><Root>...</Root></Root>. Dropping 6 characters for the opening <Root> and
                // 7 for the closing </Root> (13 in all) leaves only the row elements.
                args.Xml = xml.Substring(6, xml.Length - 13).Trim();
                ds.Clear();
                ds.Dispose();
                dataSet.Clear();
                dataSet.Dispose();

                // FillControl is raised inside the connection's using block, after both data sets
                // have been cleared and disposed.
                if (FillControl != null)
                {
                    FillControl(sender, args);
                }
            }

            #endregion
        }

        /// <summary>
        /// 快速定位
        /// </summary>
        private void txtBoxQuick_TextChanged(object sender, EventArgs e)
        {
            // The removed characters never reach the LIKE pattern that LoadItem builds. Assigning
            // Text raises TextChanged again, but that nested pass finds nothing left to remove.
            txtBoxQuick.Text = txtBoxQuick.Text.Replace("*", "").Replace("'", "").Replace("?", "");
            // palItem.Tag stays null until LoadItem has shown a page; after that, each keystroke
            // reloads the current category from offset 0.
            if (palItem.Tag != null)
            {
                string strTag = palItem.Tag.ToString();
                LoadItem(strTag, 0);
            }
        }

        /// <summary>
        /// 定位查找 按钮单击事件
        /// </summary>
        private void btnQuick_Click(object sender, EventArgs e)
        {
            // Focusing the box triggers txtBoxQuick_GotFocus, which opens the on-screen keyboard
            // in touch mode.
            txtBoxQuick.Visible = true;
            txtBoxQuick.Focus();
            txtBoxQuick.SelectAll();
            isShowLocate = true;
        }

        /// <summary>
        /// 清除 按钮单击事件
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            // Emptying the box raises TextChanged, which reloads the current category without the
            // search filter.
            txtBoxQuick.Text = string.Empty;
            txtBoxQuick.Visible = false;
            isShowLocate = false;
            if (UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel"))
            {
                Point point = palQuick.PointToScreen(new Point(txtBoxQuick.Location.X, txtBoxQuick.Location.Y));
                // In touch mode, the on-screen keyboard is moved back to the center.
                KeyboardControl.SetPosition(KeyBoardPosition.Center);
            }
            if (formRetail != null)
            {
                formRetail.SetRefItemFocus();
            }
        }

        /// <summary>
        /// 显示类型按钮类别键盘
        /// </summary>
        private void ShowKeyBoard()
        {
            // Collapses palTop so the category panel also gets the breadcrumb row's height;
            // HiddenKeyBoard reverses this.
            palItemType.Height = itemLevelPalHeight + itemTypePalHeight;
            palTop.Height = 0;
        }

        /// <summary>
        /// 隐藏类型按钮类别键盘
        /// </summary>
        private void HiddenKeyBoard()
        {
            palTop.Height = itemLevelPalHeight;
            palItemType.Height = itemTypePalHeight;
        }

        /// <summary>
        /// 键盘事件
        /// </summary>
        private void txtBoxQuick_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Refuses any typed character that appears in this string, so '%', '|', brackets and
            // the others can't be typed into the box.
            string strHasAdierasePath = "*'?%@!#$&()^|][:;<>,";
            if (strHasAdierasePath.Contains(e.KeyChar.ToString()))
            {
                e.Handled = true;
            }
        }

        private bool blItemTypeLeft;
        private bool blItemTypeRight;
        private bool blItemLeft;
        private bool blItemRight;
        private int iItemTypeLineCount;
        private int iItemTypeRowCount;
        private int iItemLineCount;
        private int iItemTypePageCount;
        private int iItemPageCount;
        public string strConn;
        private DataSet dtSource;
        /// <summary>
        /// 初始化商品选择器载入事件
        /// </summary>
        private void FrmItemPickerNew_Shown(object sender, EventArgs e)
        {
            // LoadStyle runs first so the counts below use the template's button sizes.
            LoadStyle();
            // A null sender, as from RefreshByStyle(false), skips resizing and keeps the counts
            // from the previous run.
            if (sender != null)
            {
                InitControlHeight();                            // 初始化类别 商品高度
                // Integer division floors each count. Example: with 88 by 48 item buttons and
                // ItemMargin 1, an 810 by 325 panel gives 810 / 90 = 9 per row and 325 / 49 = 6
                // rows, so 54 buttons per page.
                iItemTypeLineCount = palItemType.Width / (itemTypeStyle.ButtonWidth + (2 * ItemTypeMargin));
                iItemTypeRowCount = palItemType.Height / (itemTypeStyle.ButtonHeight + ItemTypeMargin);
                iItemLineCount = palItem.Width / (itemStyle.ButtonWidth + (2 * ItemMargin));
                // This replaces any Lines value from the template, which InitControlHeight has
                // already used to size the host splitter.
                iItemRowCount = palItem.Height / (itemStyle.ButtonHeight + ItemMargin);             // 计算获取 橱窗面板显示商品的行数
                iItemTypePageCount = iItemTypeLineCount * iItemTypeRowCount;
                iItemPageCount = iItemLineCount * iItemRowCount;
            }
            // Navigation restarts at the root level each time.
            LoadItemTypeLevel("", "", 1);
            LoadItemType(string.Empty, 1, 0);
        }

        public void RefreshByStyle(bool isResetItemHeight)
        {
            // true re-measures the panels and page sizes; false only reloads the styles and resets
            // to the root level.
            if (isResetItemHeight)
                FrmItemPickerNew_Shown(this, null);
            else
                FrmItemPickerNew_Shown(null, null);
        }

        /// <summary>
        /// 初始化控件高度
        /// </summary>
        public void InitControlHeight()
        {            
            // The breadcrumb row is one button plus four margins tall. The search box and the two
            // buttons are one button minus two margins tall and sit 2 pixels from the top.
            splitContainer1.Height = itemLevelStyle.ButtonHeight + itemLevelStyle.Margin * 4;
            txtBoxQuick.Height = itemLevelStyle.ButtonHeight - itemLevelStyle.Margin * 2;
            txtBoxQuick.Location = new Point(txtBoxQuick.Location.X, 2);
            btnQuick.Font = itemLevelStyle.ButtonFont;
            btnQuick.Height = itemLevelStyle.ButtonHeight - itemLevelStyle.Margin * 2;
            btnQuick.Location = new Point(btnQuick.Location.X, 2);
            btnClear.Font = itemLevelStyle.ButtonFont;
            btnClear.Height = itemLevelStyle.ButtonHeight - itemLevelStyle.Margin * 2;
            btnClear.Location = new Point(btnClear.Location.X, 2);

            // The category panel starts one button plus four margins tall.
            palItemType.Height = itemTypeStyle.ButtonHeight + itemTypeStyle.Margin * 4;

            //计算VScrollBar是否显示.
            int iSpliterHeight = ((this.Parent.Parent.Parent.Parent.Parent) as SplitContainer).Height - (itemLevelStyle.ButtonHeight + itemLevelStyle.Margin * 4)
                                     - (itemTypeStyle.ButtonHeight + itemTypeStyle.Margin * 4) - iItemRowCount * (itemStyle.ButtonHeight + 3 * 2);//3是上下margin之和，2是个人为设置的缓冲值

            // Requires the form to sit five parents below a SplitContainer, whose splitter is
            // moved to leave room for the two rows and iItemRowCount item rows. Example: host 600,
            // rows 40 and 36, 4 rows of 48: 600 - 40 - 36 - 4 * 54 = 308. A negative result leaves
            // the splitter where it is.
            if (iSpliterHeight>=0)
            {
                ((this.Parent.Parent.Parent.Parent.Parent) as SplitContainer).SplitterDistance = iSpliterHeight;
            }
        }

        private void LoadStyle()
        {
            // Looks for the receipt template in the xml\Receipt folder under the DataPath system
            // parameter, resolved through GetTemplateFileFullName. If that file is missing, a bare
            // relative name is tried, and if that is also absent, LoadStyleFromFile keeps the
            // current styles.
            string recieptTemplate = "单据_零售单模板";
            string filePath = string.Format("{0}\\xml\\Receipt\\{1}.xml", Common.Tools.GetStringSysPara("DataPath"), recieptTemplate);
            filePath = Common.Tools.GetTemplateFileFullName(filePath);
            if (!File.Exists(filePath))
            {
                filePath = "单据_零售单";
            }
            LoadStyleFromFile(filePath);
        }

        private void LoadStyleFromFile(string strFileName)
        {
            if (!File.Exists(strFileName))
                return;

            XmlDocument xmlDoc;
            xmlDoc = new XmlDocument();
            // A null XmlResolver stops Load from fetching external DTDs or entities that the
            // template refers to.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(strFileName);
            XmlElement element;
            // Each section is optional; a missing one keeps that style's current values.
            element = xmlDoc.SelectSingleNode("Root/ItemPicker/ItemLevel/Button") as XmlElement;
            if (element != null)
            {
                itemLevelStyle.ButtonWidth = Common.Tools.GetIntAttribute(element, "Width");
                itemLevelStyle.ButtonHeight = Common.Tools.GetIntAttribute(element, "Height");
                itemLevelStyle.FontEmSize = (float)Common.Tools.GetDoubleAttribute(element, "FontSize");
                itemLevelStyle.FontName = Common.Tools.GetStringAttribute(element, "FontFamily");
                itemLevelStyle.FontStyle = Common.Tools.GetStringAttribute(element, "FontStyle");
                itemLevelStyle.Margin = Common.Tools.GetIntAttribute(element, "Margin");
            }
            element = xmlDoc.SelectSingleNode("Root/ItemPicker/ItemType/Button") as XmlElement;
            if (element != null)
            {
                itemTypeStyle.ButtonWidth = Common.Tools.GetIntAttribute(element, "Width");
                itemTypeStyle.ButtonHeight = Common.Tools.GetIntAttribute(element, "Height");
                itemTypeStyle.Margin = Common.Tools.GetIntAttribute(element, "Margin");
                itemTypeStyle.FontEmSize = (float)Common.Tools.GetDoubleAttribute(element, "FontSize");
                itemTypeStyle.FontName = Common.Tools.GetStringAttribute(element, "FontFamily");
                itemTypeStyle.FontStyle = Common.Tools.GetStringAttribute(element, "FontStyle");
            }
            element = xmlDoc.SelectSingleNode("Root/ItemPicker/Item/Button") as XmlElement;
            if (element != null)
            {
                itemStyle.ButtonWidth = Common.Tools.GetIntAttribute(element, "Width");
                itemStyle.ButtonHeight = Common.Tools.GetIntAttribute(element, "Height");
                itemStyle.Margin = Common.Tools.GetIntAttribute(element, "Margin");
                itemStyle.FontEmSize = (float)Common.Tools.GetDoubleAttribute(element, "FontSize");
                itemStyle.FontName = Common.Tools.GetStringAttribute(element, "FontFamily");
                itemStyle.FontStyle = Common.Tools.GetStringAttribute(element, "FontStyle");
            }
            element = xmlDoc.SelectSingleNode("Root/ItemPicker/Item") as XmlElement;
            if (element != null)
            {
                int iLines = Common.Tools.GetIntAttribute(element, "Lines");
                // Lines values outside 2 to 8 are ignored, the same range that ItemRowCount
                // documents.
                if (iLines >= 2 && iLines <= 8)
                {
                    iItemRowCount = iLines;
                }
            }
        }
        
        /// <summary>
        /// Activated事件处理程序
        /// </summary>
        private void FrmItemPickerNew_Activated(object sender, EventArgs e)
        {
            // Re-runs the splitter sizing so it follows changes in the host's height.
            InitControlHeight();
        }

        /// <summary>
        /// VisibleChanged事件处理程序
        /// </summary>
        private void FrmItemPickerNew_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InitControlHeight();
            }
        }

        /// <summary>
        /// Progress values serve as step codes: 1 does nothing, and 2 reloads the root level in
        /// ProgressChanged, which BackgroundWorker raises on the thread that started it when that
        /// thread has a WinForms context.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            backgroundWorker1.ReportProgress(1);
            backgroundWorker1.ReportProgress(2);
        }

        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (this.picAnimation != null)
            {
                // Removes the loading picture once the work completes, if one was added.
                this.Controls.Remove(this.picAnimation);
                this.Refresh();
            }
        }

        private void backgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            if (e.ProgressPercentage == 1)
            {
                return;
            }
            else if (e.ProgressPercentage == 2)
            {
                // DoEvents lets pending messages such as paints run before the panels are rebuilt.
                Application.DoEvents();
                LoadItemTypeLevel("", "", 1);
                LoadItemType(string.Empty, 1, 0);
            }
        }

        private void txtBoxQuick_Enter(object sender, EventArgs e)
        {

        }

        private void txtBoxQuick_GotFocus(object sender, EventArgs e)
        {
            // The keyboard is hidden, reopened in English mode at fixed offsets from the box's
            // screen position, and then shown. palQuick.PointToScreen is used because the box's
            // Location is relative to palQuick.
            if (UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel"))
            {
                KeyboardControl.Hide();
                Point point = palQuick.PointToScreen(new Point(txtBoxQuick.Location.X, txtBoxQuick.Location.Y));
                KeyboardControl.OpenKeyboard(point.X - 392, point.Y - 189, true, InputMode.English,SysPara.GetBoolean("IspopVirtkeyboard"));
                KeyboardControl.Show();
            }
        }

        private void txtBoxQuick_LostFocus(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Lets the host put focus back in the search box with its text selected.
        /// </summary>
        public void SetLocateFocused()
        {
            if (txtBoxQuick != null)
            {
                txtBoxQuick.Focus();
                txtBoxQuick.SelectAll();
            }
        }

        private void FrmItemPickerNew_FormClosed(object sender, FormClosedEventArgs e)
        {
        }

        private void ApplyUIText()
        {
            // Replaces the designer captions with strings from the resource class.
            btnQuick.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormItemButton_btnQuick_Text;
            btnClear.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormItemButton_btnClear_Text;
        }
    }
}
