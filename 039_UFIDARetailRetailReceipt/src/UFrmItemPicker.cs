/*
 * Builds a borderless, topmost picker where the user chooses items by category, from a configured
 * commonly used list, or by a text search, and passes the chosen item's data to listeners as XML.
 * Categories and items live in two tables of dtSource. These are loaded from the database unless a
 * caller supplies them through DSTypeItem. A retail receipt template XML supplies button sizes,
 * fonts, margins, hidden categories and the commonly used IDs. Load builds the ingredient group
 * strip; Shown runs Init and then clicks the Commonly button, and each later click or keystroke
 * refills the panels through FillItemTypePanel and FillItemPanel. Those fills share the paging
 * counters, btnSelectedItemType, isSearchAll and topItemTypeLen, so the order of these calls
 * decides what the grid shows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Drawing;
using System.Data;
using System.Xml;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.RetailReceipt.Properties;
using UFIDA.Retail.TouchKeys;
using System.Data.SqlClient;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Two events are raised: SelectOpenning before an item is added, which listeners may cancel,
    /// and FillControl with the item XML. Callers set formRetail, and optionally DSTypeItem and
    /// CustomItemRange, before the form is shown.
    /// </summary>
    public class UFrmItemPicker : Form
    {
        public static string ingredientTableName = "RetailVouchIngredient";

        #region Windows Form Designer
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Root panel. FillItemPanel uses its Height as the budget for item rows, after subtracting
        /// the search bar, the category rows and the ingredient strip.
        /// </summary>
        private System.Windows.Forms.Panel MainPanel;
        /// <summary>
        /// Holds the item buttons. FillItemPanel clears and refills it, placing rows below
        /// ItemTypePanel.Bottom, and adds lblInfo here when no commonly used list is configured.
        /// </summary>
        private System.Windows.Forms.Panel ItemPanel;
        private System.Windows.Forms.Panel SearchPanel;
        /// <summary>
        /// Stacks the top-level and second-level category rows. Its Height is reset to the sum of
        /// the two whenever either row is rebuilt.
        /// </summary>
        private System.Windows.Forms.Panel ItemTypePanel;
        /// <summary>
        /// A Height of 0 hides the second row. FillItemTypePanel sizes it to the number of
        /// subcategory rows it needs.
        /// </summary>
        private System.Windows.Forms.Panel SecondLevelItemTypePanel;
        private System.Windows.Forms.Panel ToplevelItemTypePanel;
        /// <summary>
        /// Hint for an empty Commonly view. The constructor replaces its designer text from the
        /// resource strings.
        /// </summary>
        private System.Windows.Forms.Label lblInfo;
        private System.Windows.Forms.VScrollBar vScrollBar1;
        /// <summary>
        /// Ingredient group strip. It stays hidden until InitIngredientGroupPanel finds at least
        /// one active group.
        /// </summary>
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.Windows.Forms.Panel panelline;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout: MainPanel fills the form. The category panel and a one-pixel line dock
        /// at the top, the ingredient strip and search bar dock at the bottom, and ItemPanel fills
        /// the rest. The sizes set here are starting values that FillItemTypePanel and
        /// FillItemPanel overwrite at run time.
        /// </summary>
        private void InitializeComponent()
        {
            this.MainPanel = new System.Windows.Forms.Panel();
            this.panelline = new System.Windows.Forms.Panel();
            this.ItemTypePanel = new System.Windows.Forms.Panel();
            this.SecondLevelItemTypePanel = new System.Windows.Forms.Panel();
            this.ToplevelItemTypePanel = new System.Windows.Forms.Panel();
            this.ItemPanel = new System.Windows.Forms.Panel();
            this.vScrollBar1 = new System.Windows.Forms.VScrollBar();
            this.lblInfo = new System.Windows.Forms.Label();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.SearchPanel = new System.Windows.Forms.Panel();
            this.MainPanel.SuspendLayout();
            this.ItemTypePanel.SuspendLayout();
            this.ItemPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.BackColor = System.Drawing.Color.Transparent;
            this.MainPanel.Controls.Add(this.panelline);
            this.MainPanel.Controls.Add(this.ItemTypePanel);
            this.MainPanel.Controls.Add(this.ItemPanel);
            this.MainPanel.Controls.Add(this.flowLayoutPanel1);
            this.MainPanel.Controls.Add(this.SearchPanel);
            this.MainPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.MainPanel.Location = new System.Drawing.Point(0, 0);
            this.MainPanel.Name = "MainPanel";
            this.MainPanel.Size = new System.Drawing.Size(423, 588);
            this.MainPanel.TabIndex = 0;
            // 
            // panelline
            // 
            this.panelline.BackColor = System.Drawing.Color.Transparent;
            this.panelline.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelline.Location = new System.Drawing.Point(0, 204);
            this.panelline.Name = "panelline";
            this.panelline.Size = new System.Drawing.Size(423, 1);
            this.panelline.TabIndex = 7;
            // 
            // ItemTypePanel
            // 
            this.ItemTypePanel.BackColor = System.Drawing.Color.Transparent;
            this.ItemTypePanel.Controls.Add(this.SecondLevelItemTypePanel);
            this.ItemTypePanel.Controls.Add(this.ToplevelItemTypePanel);
            this.ItemTypePanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.ItemTypePanel.Location = new System.Drawing.Point(0, 0);
            this.ItemTypePanel.Name = "ItemTypePanel";
            this.ItemTypePanel.Size = new System.Drawing.Size(423, 204);
            this.ItemTypePanel.TabIndex = 4;
            // 
            // SecondLevelItemTypePanel
            // 
            this.SecondLevelItemTypePanel.AutoScroll = true;
            this.SecondLevelItemTypePanel.BackColor = System.Drawing.Color.FromArgb(219, 229, 239);
            this.SecondLevelItemTypePanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.SecondLevelItemTypePanel.Location = new System.Drawing.Point(0, 100);
            this.SecondLevelItemTypePanel.Name = "SecondLevelItemTypePanel";
            this.SecondLevelItemTypePanel.Size = new System.Drawing.Size(423, 100);
            this.SecondLevelItemTypePanel.TabIndex = 3;
            // 
            // ToplevelItemTypePanel
            // 
            this.ToplevelItemTypePanel.BackColor = System.Drawing.Color.Transparent;
            this.ToplevelItemTypePanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.ToplevelItemTypePanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.ToplevelItemTypePanel.Location = new System.Drawing.Point(0, 0);
            this.ToplevelItemTypePanel.Name = "ToplevelItemTypePanel";
            this.ToplevelItemTypePanel.Size = new System.Drawing.Size(423, 100);
            this.ToplevelItemTypePanel.TabIndex = 2;
            this.ToplevelItemTypePanel.Paint += new System.Windows.Forms.PaintEventHandler(this.FirstItemTypePanel_Paint);
            // 
            // ItemPanel
            // 
            this.ItemPanel.AutoScroll = true;
            this.ItemPanel.BackColor = System.Drawing.Color.FromArgb(178, 205, 226);
            this.ItemPanel.Controls.Add(this.vScrollBar1);
            this.ItemPanel.Controls.Add(this.lblInfo);
            this.ItemPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ItemPanel.Location = new System.Drawing.Point(0, 0);
            this.ItemPanel.Name = "ItemPanel";
            this.ItemPanel.Size = new System.Drawing.Size(423, 531);
            this.ItemPanel.TabIndex = 4;
            // 
            // vScrollBar1
            // 
            this.vScrollBar1.Dock = System.Windows.Forms.DockStyle.Right;
            this.vScrollBar1.Location = new System.Drawing.Point(407, 0);
            this.vScrollBar1.Name = "vScrollBar1";
            this.vScrollBar1.Size = new System.Drawing.Size(16, 531);
            this.vScrollBar1.TabIndex = 3;
            // 
            // lblInfo
            // 
            this.lblInfo.AutoSize = true;
            this.lblInfo.Font = new System.Drawing.Font("微软雅黑", 11.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lblInfo.ForeColor = System.Drawing.Color.FromArgb(254, 151, 17);
            this.lblInfo.Location = new System.Drawing.Point(72, 160);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(249, 19);
            this.lblInfo.TabIndex = 1;
            this.lblInfo.Text = "请在开单界面设置中添加常用商品。";
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.BackColor = System.Drawing.Color.White;
            this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.flowLayoutPanel1.Location = new System.Drawing.Point(0, 531);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(423, 26);
            this.flowLayoutPanel1.TabIndex = 6;
            this.flowLayoutPanel1.Visible = false;
            // 
            // SearchPanel
            // 
            this.SearchPanel.BackColor = System.Drawing.Color.FromArgb(196, 218, 232);
            this.SearchPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.SearchPanel.Location = new System.Drawing.Point(0, 557);
            this.SearchPanel.Name = "SearchPanel";
            this.SearchPanel.Size = new System.Drawing.Size(423, 31);
            this.SearchPanel.TabIndex = 5;
            this.SearchPanel.Paint += new System.Windows.Forms.PaintEventHandler(this.SearchPanel_Paint);
            // 
            // UFrmItemPicker
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(423, 588);
            this.ControlBox = false;
            this.Controls.Add(this.MainPanel);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "UFrmItemPicker";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "商品选择器";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.UFrmItemPicker_Load);
            this.Shown += new System.EventHandler(this.UFrmItemPicker_Shown);
            this.MainPanel.ResumeLayout(false);
            this.ItemTypePanel.ResumeLayout(false);
            this.ItemPanel.ResumeLayout(false);
            this.ItemPanel.PerformLayout();
            this.ResumeLayout(false);
        }
        #endregion

        #region property
        private static Color foreColor = Color.FromArgb(60, 112, 183);
        private static Color mouseDownForeColor = Color.FromArgb(60, 112, 183);

        #region Define Controls
        /// <summary>
        /// Commonly button, created once. FillItemTypePanel styles it and wires its click at level
        /// 1. The Shown handler clicks it, and so does the search box whenever its text becomes
        /// empty.
        /// </summary>
        public UButton btnCommonly = new UButton();
        /// <summary>
        /// Last clicked category, Commonly or second-row paging button. The search handler reads
        /// its Tag to know which category context to refill.
        /// </summary>
        private UButton btnSelectedItemType = new UButton();
        private UTextBox txtSearch = new UTextBox();
        private UButton btnClear = new UButton();

        #endregion

        #region Define values
        /// <summary>
        /// 记录一级商品类别编码的前几位对应的图片索引
        /// </summary>
        Dictionary<string, int> topItemTypeImgIndexs = new Dictionary<string, int>();

        /// <summary>
        /// Raw, uppercased Value of the template's CommonlyUsedItems node. An empty string means
        /// either not loaded yet or not configured, so GetDataCommonlyUsedItems rereads the
        /// template every time it is still empty.
        /// </summary>
        string commonlyUsedItems = "";

        /// <summary>
        /// Prefix length that maps an item's type code to its top-level category. It is set from
        /// the first top-level code and afterwards only shrinks, when FillItemPanel meets a shorter
        /// code.
        /// </summary>
        int topItemTypeLen = 4;

        string currentSelectItemType = "";
        #endregion

        #region customize Define property
        /// <summary>
        /// Raised after an item click, with the item's row elements in the Xml property of the
        /// args.
        /// </summary>
        public event CustomEventHandler FillControl;
        /// <summary>
        /// Raised first on an item click. If a listener sets Cancel on the args, the database
        /// lookup and FillControl are skipped.
        /// </summary>
        public event CustomEventHandler SelectOpenning;


        /// <summary>
        /// 当前选择的商品类别
        /// </summary>
        public string CurrentSelectItemType
        {
            set { currentSelectItemType = value; }
            get { return currentSelectItemType; }
        }

        public int SellState
        {
            get { return iSellState; }
            set { iSellState = value; }
        }

        /// <summary>
        /// A dataset set here before the form is shown makes Init skip FillData, and with it the
        /// NoDisplayItemType filtering in UpdateItemType. Table 0 must hold categories and table 1
        /// items, with the columns the Select filters name.
        /// </summary>
        public System.Data.DataSet DSTypeItem
        {
            set { dtSource = value; }
        }

        /// <summary>
        /// A DataTable filter expression. When non-empty, GetDataItems ANDs it in place of both the
        /// category prefix and the search text.
        /// </summary>
        public string CustomItemRange
        {
            get { return strCustomItemRange; }
            set
            {
                if (value != strCustomItemRange)
                {
                    strCustomItemRange = value;
                }
            }
        }

        /// <summary>
        /// Four-slot image arrays. Their Length of 4 is the modulus for category image indexes, and
        /// InitBackgroundImages sets every slot to null.
        /// </summary>
        private System.Drawing.Image[] _BtnItemTypeBgImgs = new System.Drawing.Image[4];
        private System.Drawing.Image[] _BtnItemTypeMouseDownBgImgs = new System.Drawing.Image[4];
        private System.Drawing.Image[] _BtnItemBgImgs = new System.Drawing.Image[4];
        private System.Drawing.Image[] _BtnItemMouseDownBgImgs = new System.Drawing.Image[4];

        /// <summary>
        /// Default item and category button sizes. InitBackgroundImages resets them, and the fill
        /// methods replace them with template values when the attributes exist.
        /// </summary>
        private int _BtnItemWidth = 78;
        private int _BtnItemHeight = 43;
        private int _BtnItemTypeWidth = 78;
        private int _BtnItemTypeHeight = 60;
        private Padding _BtnItemTypeMargin = new Padding(4, 4, 4, 4);
        private Padding _BtnItemMargin = new Padding(4, 4, 4, 4);


        /// <summary>
        /// Paging state of the item grid, recomputed by FillItemPanel. _PalItemPageNumber is
        /// 1-based and is reset to 1 by every category, Commonly or search change.
        /// </summary>
        private int _PalItemRows = 1;
        private int _PalItemCols = 1;
        private int _PalItemPageSize = 1;
        private int _PalItemTotalPage = 1;
        private int _PalItemPageNumber = 1;
        private int _PalItemTotalRecord = 1;

        /// <summary>
        /// Matching paging state for the second category row, recomputed by
        /// FillItemTypePanelForPage and moved by its Pre and Next buttons.
        /// </summary>
        private int _PalItemTypeRows = 1;
        private int _PalItemTypeCols = 1;
        private int _PalItemTypePageSize = 1;
        private int _PalItemTypeTotalPage = 1;
        private int _PalItemTypePageNumber = 1;
        private int _PalItemTypeTotalRecord = 1;




        /// <summary>
        /// Table 0 holds categories from procGetItemType and table 1 holds sellable items. The
        /// GetData methods return empty arrays while it is null or has too few tables.
        /// </summary>
        private System.Data.DataSet dtSource;
        private string strCustomItemRange = "";
        #endregion
        #endregion

        #region construction

        /// <summary>
        /// 构造函数
        /// </summary>
        public UFrmItemPicker()
        {
            // The designer controls must exist before lblInfo is touched; its text is then taken
            // from the resource strings.
            InitializeComponent();

            this.lblInfo.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0304;
        }
        #endregion

        #region Init

        /// <summary>
        /// 初始化控件,模板文件，商品数据集，商品类别
        /// </summary>
        private void Init()
        {
            // 初始化模板文件
            string templateFilePath = string.Format("{0}\\xml\\Receipt\\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath"));

            // 为了使自定义双分屏的模板生效 
            templateFilePath = Tools.GetTemplateFileFullName(templateFilePath);
            // A missing template aborts Init with FileNotFoundException, which surfaces from the
            // Shown handler before any button is built.
            if (!System.IO.File.Exists(templateFilePath))
            {
                throw new System.IO.FileNotFoundException(templateFilePath);
            }
            // Kept for the life of the form. Each button builder reads sizes and fonts under
            // /Root/ItemPicker and falls back to its defaults when this is null or a node is
            // absent.
            ItemSetTemplate = new System.Xml.XmlDocument();
            ItemSetTemplate.Load(templateFilePath);

            // 初始化控件的背景图片
            InitBackgroundImages();
            // A dataset supplied through DSTypeItem is used as is. Only a dataset loaded here goes
            // through UpdateItemType.
            if (dtSource == null)
            {
                FillData();
            }
            // Must run after the data exists and before any Commonly or search fill, because
            // FillItemPanel looks items up in these indexes.
            InitTopItemTypeImgIndexs();
            // An empty prefix at level 1 builds the top row, with the Commonly button in slot 1.
            // At level 1 each category computes its own index (i - 2) % 4, while the Commonly
            // button's Tag keeps the -1 passed here.
            FillItemTypePanel("", 1, -1);
            InitSearchPanel();
            // Colors set after layout override the designer colors of the strip, the rows and the
            // grid.
            flowLayoutPanel1.BackColor = Color.White;
            ToplevelItemTypePanel.BackColor = Color.White;
            SecondLevelItemTypePanel.BackColor = Color.White;
            ItemPanel.BackColor = Color.White;
            ItemTypePanel.BackColor = Color.FromArgb(242, 246, 252);
        }

        /// <summary>
        /// Lays out the label, text box and clear button inside SearchPanel and wires the box's
        /// click, key filter and live search. Each call adds the handlers again; Init calls it
        /// once.
        /// </summary>
        public void InitSearchPanel()
        {
            int leftR = 0;
            int topR = 0;
            #region btnClear

            btnClear.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            btnClear.ForeColor = System.Drawing.Color.White;
            btnClear.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0303;
            btnClear.Width = Resources.delBtn_bg.Width;
            btnClear.Height = Resources.delBtn_bg.Height;
            btnClear.BackColor = Color.FromArgb(0, 175, 226);
            btnClear.BorderColor = Color.FromArgb(0, 175, 226);
            btnClear.MouseDownBackColor = Color.FromArgb(251, 251, 251);
            btnClear.IsRoundCorner = true;
            // Right-aligns the clear button with twice the category right margin as a gap. With
            // the designer width of 423 and a margin of 4, its left edge is 415 minus its width.
            // The top centers it vertically and moves it down one pixel.
            leftR = SearchPanel.Width - _BtnItemTypeMargin.Right * 2 - btnClear.Width;
            topR = (SearchPanel.Height - btnClear.Height) / 2 + 1;
            btnClear.Location = new System.Drawing.Point(leftR, topR);
            #endregion
            #region lbSearch
            Label lbSearch = new Label();

            lbSearch.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
            lbSearch.ForeColor = System.Drawing.Color.Black;
            lbSearch.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0292;

            // Measures the label text so the label is just wide enough and vertically centered in
            // the bar.
            Size strSize = SearchPanel.CreateGraphics().MeasureString(lbSearch.Text, lbSearch.Font).ToSize();

            lbSearch.Width = strSize.Width + 1;
            lbSearch.Location = new System.Drawing.Point(_BtnItemTypeMargin.Left * 2, (SearchPanel.Height - strSize.Height) / 2
                + 1);
            #endregion
            #region txtbSearch
            txtSearch.Font = new System.Drawing.Font("微软雅黑", 13.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
            txtSearch.BackColor = Color.White;
            txtSearch.BorderColor = Color.FromArgb(229, 229, 229);
            txtSearch.GotFocusBorderColor = Color.FromArgb(229, 229, 229);
            txtSearch.Height = btnClear.Height;
            // The text box spans the gap between label and clear button with 5 pixels on each
            // side: it starts at lbSearch.Right + 5 and is 10 pixels narrower than the gap.
            txtSearch.Width = btnClear.Left - lbSearch.Right - 10;

            txtSearch.Location = new System.Drawing.Point(lbSearch.Right + 5, topR);

            txtSearch.TextBox.Click += new EventHandler(delegate(Object sender, EventArgs e)
            {
                #region 1024
                // The on-screen numeric keyboard opens only in touch-panel mode. On work areas
                // wider than 800 pixels it opens at a fixed offset from a screen point taken
                // through SearchPanel; otherwise it opens just left of the text box and 36 pixels
                // lower. An already visible keyboard is only switched to numeric mode,
                // repositioned and shown.
                if (Tools.GetBoolSysPara("IsTouchPanel"))
                {
                    if (System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width > 800)
                    {
                        if (Tools.GetBoolSysPara("IsTouchPanel"))
                        {
                            Point pt = SearchPanel.PointToScreen(new System.Drawing.Point(MainPanel.Location.X,
                                MainPanel.Location.Y));
                            if (!KeyboardControl.IsWindowVisible())
                            {
                                KeyboardControl.OpenKeyboard(pt.X - 594, pt.Y - 164, true, InputMode.Numeric);
                            }
                            KeyboardControl.SetInputMode(InputMode.Numeric);
                            KeyboardControl.SetPosition(KeyBoardPosition.Left);
                            KeyboardControl.ShowTitle();
                            KeyboardControl.Show();
                        }
                    }
                    else
                    {
                        Point pt = SearchPanel.PointToScreen(new System.Drawing.Point(txtSearch.Location.X,
                             txtSearch.Location.Y));

                        if (!KeyboardControl.IsWindowVisible())
                        {
                            KeyboardControl.OpenKeyboard(pt.X - KeyboardControl.GetKeyboardWidth(InputMode.Numeric) - 2, pt.Y + 36, true, InputMode.Numeric);
                        }
                        KeyboardControl.SetInputMode(InputMode.Numeric);
                        KeyboardControl.SetPosition(KeyBoardPosition.Left);
                        KeyboardControl.ShowTitle();
                        KeyboardControl.Show();
                    }
                }
                #endregion
                // Focus plus select-all let the next keystroke or scan replace the previous search
                // text.
                txtSearch.Focus();
                txtSearch.TextBox.Focus();
                txtSearch.TextBox.SelectAll();
            });
            txtSearch.TextBox.KeyPress += new KeyPressEventHandler(delegate(Object sender, KeyPressEventArgs e)
            {
                // Keystrokes in this set are swallowed. The text is later pasted into DataTable
                // LIKE filters, where quotes, wildcards and brackets would change the expression.
                string strKey = "*'?%@!#$&()^|][:;<>,";
                //检验内码中是否含有特殊字符并处理
                if (strKey.Contains(e.KeyChar.ToString()))
                {
                    e.Handled = true;
                }
            });
            txtSearch.TextBox.TextChanged += new EventHandler(delegate(Object sender, EventArgs e)
            {
                // Pasted text skips KeyPress, so three of the characters are stripped here as
                // well. Assigning a changed Text raises TextChanged again, and the second pass
                // finds nothing left to strip.
                txtSearch.Text = txtSearch.Text.Replace("*", "").Replace("'", "").Replace("?", "");
                // Acts only when the selected button's Tag splits into exactly three parts, as
                // category and Commonly tags do. The four-part tags of second-row paging buttons
                // leave the grid as it is.
                if (btnSelectedItemType.Tag != null)
                {
                    string varTag = btnSelectedItemType.Tag.ToString();
                    string[] tags = varTag.Split('|');
                    if (tags.Length == 3)
                    {
                        // Non-empty text searches all items, and isSearchAll makes the paging
                        // buttons keep searching. Clearing the text returns to the Commonly view
                        // through a simulated click. Example: typing ab with category 01 selected
                        // calls FillItemPanel("01", imgIndex, true), which uses 01 only for its
                        // paging buttons and matches ab in the item code, the add code or
                        // fchrPYCode.
                        _PalItemPageNumber = 1;
                        if (txtSearch.Text != "")
                        {
                            isSearchAll = true;
                            FillItemPanel(tags[0], Convert.ToInt32(tags[2]), isSearchAll);
                        }
                        else
                        {
                            isSearchAll = false;
                            btnCommonly.PerformClick();
                        }
                    }
                }
            });
            #endregion
            #region btnClear.Click
            // Emptying the text goes through TextChanged, so the grid falls back to Commonly items
            // before focus moves. The host form, when set, is then asked to focus its item field.
            btnClear.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                txtSearch.Text = "";

                txtSearch.TextBox.Focus();
                if (this.formRetail != null)
                {
                    formRetail.SetRefItemFocus();
                }
            });
            #endregion

            SearchPanel.Controls.Add(lbSearch);
            SearchPanel.Controls.Add(txtSearch);
            SearchPanel.Controls.Add(btnClear);
            SearchPanel.BackColor = Color.White;

        }

        /// <summary>
        /// 填充数据集的函数
        /// </summary>
        private void FillData()
        {
            // One batch returns two result sets. procGetItemType fills table 0 with categories.
            // The SELECT fills table 1 with items that are not marked unused, are marked for sale,
            // and are either in pool mode or have ftinItemModel above 0, ordered by category code
            // and then name. fchrPYCode is a computed column that the search filter matches.
            string strSql = "exec procGetItemType; SELECT ftinItemModel,fchrItemType,cast(a.fchrItemID as varchar(50)) as fchrItemID,fchrItemCode,fchrAddCode,fchrItemName,fchrQuarter,fchrSpec,fchrYear,fbitSpecial,fintValidDays,fchrProducingArea,flotQuotePrice,dbo.f_GetPy(fchrItemName) as fchrPYCode FROM Item a WITH(NOLOCK) INNER JOIN ItemType b ON a.fchrItemTypeID = b.fchrItemTypeID WHERE fbitNoUsed=0 AND fbitCanSale=1 AND ((SELECT TOP 1 fchrValue FROM setting WHERE fchrcode='IsPoolEnabled')=1 OR ftinItemModel >0) ORDER By b.fchrItemType,fchrItemName;";
            dtSource = SqlAccess.ExecuteDataset(Tools.GetStringSysPara("SysConn"), CommandType.Text, strSql);
            // Hidden categories are removed right after loading, before any index or button is
            // built from the table.
            UpdateItemType();
        }

        /// <summary>
        /// 移除模板中设置为不显示的商品类别
        /// </summary>
        public void UpdateItemType()
        {
            string templateFilePath = string.Format("{0}\\xml\\Receipt\\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath"));

            // 为了使自定义双分屏的模板生效 
            templateFilePath = Tools.GetTemplateFileFullName(templateFilePath);
            if (!System.IO.File.Exists(templateFilePath))
            {
                throw new System.IO.FileNotFoundException(templateFilePath);
            }

            XmlDocument doc = new XmlDocument();
            doc.Load(templateFilePath);
            // A missing NoDisplayItemType node leaves the list empty, and the method then changes
            // nothing.
            XmlNode ndNoDisplayItemType = doc.DocumentElement.SelectSingleNode("/Root/NoDisplayItemType");

            string noDisplayItemType = string.Empty;

            DataRow[] dels = new DataRow[0];
            if (ndNoDisplayItemType != null)
            {
                // The uppercased Value is inserted verbatim into an IN list. It must therefore be
                // a comma-separated list of quoted category IDs that is valid as a DataTable
                // expression.
                noDisplayItemType = Tools.GetStringAttribute(ndNoDisplayItemType as XmlElement,
                "Value").ToUpper();
            }
            string strSql = "1=1";
            if (!String.IsNullOrEmpty(noDisplayItemType))
            {
                strSql += string.Format(" AND fchrItemTypeID in ({0})", noDisplayItemType);
                dels = dtSource.Tables[0].Select(strSql);
                bool isEnd = false;
                int intLevel = 0; bool currLevelIsEnd = false;
                // No row matches the hidden IDs, so the table is left unchanged.
                if (dels.Length == 0)
                {
                    return;
                }
                // IDs are copied out first, so the nested loop can delete rows without running the
                // Select again.
                List<string> nodel = new List<string>();
                foreach (DataRow del in dels)
                {
                    string fchrItemTypeID = del["fchrItemTypeID"].ToString();
                    nodel.Add(fchrItemTypeID);
                }
                // For each hidden ID, rows are walked in table order. The hidden row records its
                // level, sets currLevelIsEnd to true when its fbitEnd is false, and is deleted.
                // While that flag holds, any later row at a deeper level moves up one level.
                // Example: hiding a level-1 category whose fbitEnd is false turns its level-2
                // children into level 1 and level-3 grandchildren into level 2, so they appear in
                // the upper rows.
                foreach (string fchrItemTypeID in nodel)
                {
                    foreach (DataRow dr in dtSource.Tables[0].Rows)
                    {
                        // Rows deleted earlier in the pass are skipped, because reading a deleted
                        // row's fields throws.
                        if (dr.RowState != DataRowState.Deleted)
                        {
                            if (dr["fchrItemTypeID"].ToString() == fchrItemTypeID.ToString())
                            {
                                isEnd = Tools.GetBoolColumnValue(dr["fbitEnd"]);
                                if (!isEnd)
                                {
                                    currLevelIsEnd = true;
                                }
                                else
                                {
                                    currLevelIsEnd = false;
                                }
                                intLevel = Tools.GetIntColumnValue(dr["fintLevel"]);
                                dr.Delete();
                            }
                            else if (currLevelIsEnd && Tools.GetIntColumnValue(dr["fintLevel"]) > intLevel)
                            {
                                dr["fintLevel"] = Tools.GetIntColumnValue(dr["fintLevel"]) - 1;
                            }
                        }
                    }
                }
                // AcceptChanges drops the deleted rows, so later Select calls and the image index
                // map see only the rows that remain.
                dtSource.Tables[0].AcceptChanges();//提交
            }

        }
        /// <summary>
        /// 初始化一级商品类别编码前几位对应的图片文件的索引
        /// </summary>
        public void InitTopItemTypeImgIndexs()
        {
            // Each top-level code gets an index that cycles over the four image slots in table
            // order, and the first code's length becomes the prefix length for items. Example:
            // codes 01 to 05 give a length of 2 and indexes 0, 1, 2, 3, 0. A repeated code keeps
            // its first index.
            DataRow[] drItemTypes = GetDataItemTypes("", 1);
            for (int i = 0; i < drItemTypes.Length; i++)
            {
                string fchrItemType = drItemTypes[i]["fchrItemType"].ToString();
                if (i == 0)
                {
                    topItemTypeLen = fchrItemType.Length;
                }
                int imgIndex = i % this._BtnItemTypeBgImgs.Length;
                if (!topItemTypeImgIndexs.ContainsKey(fchrItemType))
                {
                    topItemTypeImgIndexs.Add(fchrItemType, imgIndex);
                }
            }
        }


        /// <summary>
        /// Filter example: ("01", 2) gives fintLevel=2 and fchrItemType like '01%', which selects
        /// the subcategories under 01. An empty prefix returns the whole level, and the result is
        /// an empty array while no dataset is loaded.
        /// </summary>
        private DataRow[] GetDataItemTypes(string fchrItemType, int fintLevel)
        {
            DataRow[] result = new DataRow[] { };
            if (dtSource != null && dtSource.Tables.Count > 0)
            {
                string filter = "fintLevel=" + fintLevel.ToString();
                if (fchrItemType.Length > 0)
                {
                    filter += string.Format(" and fchrItemType like '{0}%'", fchrItemType);
                }

                result = dtSource.Tables[0].Select(filter);
            }
            return result;
        }

        /// <summary>
        /// Precedence: a CustomItemRange replaces everything. Otherwise a category prefix wins over
        /// the search text, and with neither all items are returned. Example: ("") with text ab
        /// gives 1=1 AND (fchrPYCode LIKE '%ab%' OR fchrAddCode LIKE '%ab%' OR fchrItemCode LIKE
        /// '%ab%').
        /// </summary>
        private DataRow[] GetDataItems(string fchrItemType)
        {
            DataRow[] result = new DataRow[] { };
            if (dtSource != null && dtSource.Tables.Count > 1)
            {
                string filter = "1=1";
                if (string.IsNullOrEmpty(strCustomItemRange))
                {
                    if (!String.IsNullOrEmpty(fchrItemType))
                    {
                        filter += string.Format(" AND fchrItemType LIKE '{0}%'", fchrItemType);
                    }
                    else if (!String.IsNullOrEmpty(this.txtSearch.Text))
                    {
                        filter += String.Format(" AND (fchrPYCode LIKE '%{0}%' OR fchrAddCode LIKE '%{0}%' OR  fchrItemCode LIKE '%{0}%')", txtSearch.Text);
                    }
                }
                else
                {
                    filter += string.Format(" AND ({0})", strCustomItemRange);
                }

                result = dtSource.Tables[1].Select(filter);
            }

            return result;
        }

        /// <summary>
        /// Returns the items named in the template's list, in the list's own order rather than
        /// table order.
        /// </summary>
        private DataRow[] GetDataCommonlyUsedItems()
        {
            DataRow[] result = new DataRow[] { };

            // An empty list is reloaded from the template on every call, so a list that is not
            // configured costs one file read per Commonly fill.
            if (commonlyUsedItems.Length == 0)
            {
                LoadCommonlyUsedItems();
            }

            if (dtSource != null && dtSource.Tables.Count > 1)
            {
                string filter = "1=1";
                if (!string.IsNullOrEmpty(commonlyUsedItems))
                {
                    // The configured Value is inserted verbatim, so the IDs must be quoted, for
                    // example 'A1','B2'.
                    filter += string.Format(" AND fchrItemID in ({0})", commonlyUsedItems);
                    result = dtSource.Tables[1].Select(filter);
                }
            }


            if (result.Length == 0)
            {
                return result;
            }


            // Dictionary.Add throws when two matched rows share a fchrItemID, so item IDs in table
            // 1 are expected to be unique.
            Dictionary<string, DataRow> dictItems = new Dictionary<string, DataRow>();

            foreach (DataRow dr in result)
            {
                string fchrItemID = dr["fchrItemID"].ToString();
                dictItems.Add(fchrItemID, dr);
            }

            List<DataRow> listResult = new List<DataRow>();
            // Quotes are stripped and empty entries dropped, then rows are emitted in list order
            // and IDs without a row are skipped. Example: a Value of 'B','A','Z' with rows A and B
            // returns B then A. Each lookup is an exact, case-sensitive match against fchrItemID
            // as loaded.
            string[] itemIDs = commonlyUsedItems.Replace("'", "").Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string itemID in itemIDs)
            {
                if (dictItems.ContainsKey(itemID))
                {
                    listResult.Add(dictItems[itemID]);
                }
            }
            return listResult.ToArray();

        }



        /// <summary>
        /// 加载常用商品,xml中定义常用商品的商品id集合
        /// </summary> 
        private void LoadCommonlyUsedItems()
        {

            // Reads the template from disk again, independent of ItemSetTemplate, and throws
            // FileNotFoundException if the file is gone.
            string templateFilePath = string.Format("{0}\\xml\\Receipt\\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath"));
            // 为了使自定义双分屏的模板生效 
            templateFilePath = Tools.GetTemplateFileFullName(templateFilePath);
            if (!System.IO.File.Exists(templateFilePath))
            {
                throw new System.IO.FileNotFoundException(templateFilePath);
            }
            string commonlyUsedItemsString = "";

            XmlDocument doc = new XmlDocument();
            doc.Load(templateFilePath);
            XmlNode ndCommonlyUsedItems = doc.DocumentElement.SelectSingleNode("/Root/CommonlyUsedItems");
            // A missing node or Value attribute leaves the list empty. FillItemPanel treats that
            // as not configured and shows the hint.
            if (ndCommonlyUsedItems != null && ndCommonlyUsedItems.Attributes["Value"] != null)
            {
                commonlyUsedItemsString = ndCommonlyUsedItems.Attributes["Value"].Value.ToUpper();
            }

            commonlyUsedItems = commonlyUsedItemsString;
        }


        /// <summary>
        /// 初始化控件的背景图片
        /// </summary>
        private void InitBackgroundImages()
        {
            // Every image slot is cleared and the default sizes are restored. The category button
            // height drops here from the field's 60 to 43, and only the array lengths matter
            // afterwards, as the modulus for image indexes.
            this._BtnItemTypeBgImgs[0] = null;
            this._BtnItemTypeBgImgs[1] = null;
            this._BtnItemTypeBgImgs[2] = null;
            this._BtnItemTypeBgImgs[3] = null;

            this._BtnItemTypeMouseDownBgImgs[0] = null;
            this._BtnItemTypeMouseDownBgImgs[1] = null;
            this._BtnItemTypeMouseDownBgImgs[2] = null;
            this._BtnItemTypeMouseDownBgImgs[3] = null;

            this._BtnItemTypeWidth = 78;
            this._BtnItemTypeHeight = 43;
            this._BtnItemBgImgs[0] = null;
            this._BtnItemBgImgs[1] = null;
            this._BtnItemBgImgs[2] = null;
            this._BtnItemBgImgs[3] = null;
            this._BtnItemMouseDownBgImgs[0] = null;
            this._BtnItemMouseDownBgImgs[1] = null;
            this._BtnItemMouseDownBgImgs[2] = null;
            this._BtnItemMouseDownBgImgs[3] = null;
            this._BtnItemWidth = 78;
            this._BtnItemHeight = 43;
        }

        #endregion

        #region Create Element
        /// <summary>
        /// 翻到上一页的button panel
        /// </summary>
        /// <param name="fchrItemType"></param>
        /// <param name="imgIndex"></param>
        /// <param name="location"></param>
        /// <returns></returns>
        private Panel GetbtnPreviousPanel(string fchrItemType, int imgIndex, Point location)
        {
            // Builds the previous-page slot of the item grid. Its size comes from the item button
            // template node, so it lines up with the item buttons.
            UButton btnPrevious = new UButton();
            btnPrevious.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            btnPrevious.ForeColor = Color.FromArgb(255, 255, 255);
            btnPrevious.BorderColor = Color.FromArgb(193, 193, 193);
            btnPrevious.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0305;
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/Item/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        btnPrevious.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        btnPrevious.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            btnPrevious.BackColor = Color.FromArgb(93, 201, 237);
            btnPrevious.Location = new System.Drawing.Point(_BtnItemMargin.Left, _BtnItemMargin.Top);
            btnPrevious.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                // The closure keeps the fchrItemType and imgIndex of the fill that created it, but
                // reads isSearchAll at click time. A page turn therefore repeats the current
                // search or category view, and the page number stays at 1 or above.
                _PalItemPageNumber--;
                if (_PalItemPageNumber <= 0)
                {
                    _PalItemPageNumber = 1;
                }
                FillItemPanel(fchrItemType, imgIndex, isSearchAll);

                txtSearch.Focus();
                txtSearch.TextBox.Focus();
                txtSearch.TextBox.SelectAll();
            });
            // The container size matches GetbtnItemPanel's: button width plus left and right
            // margins, and button height plus twice the top margin.
            var pnPre = new Panel
            {
                Width = btnPrevious.Width + _BtnItemMargin.Left + _BtnItemMargin.Right,
                Height = btnPrevious.Height + _BtnItemMargin.Top * 2,
                Location = location
            };
            pnPre.Controls.Add(btnPrevious);
            return pnPre;
        }

        /// <summary>
        /// 翻到下一页的button panel
        /// </summary>
        /// <param name="fchrItemType"></param>
        /// <param name="imgIndex"></param>
        /// <param name="location"></param>
        /// <returns></returns>
        private Panel GetbtnNextPanel(string fchrItemType, int imgIndex, Point location)
        {
            UButton btnNext = new UButton();
            btnNext.Font = new System.Drawing.Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            btnNext.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            btnNext.BorderColor = Color.FromArgb(193, 193, 193);
            btnNext.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0306;

            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/Item/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        btnNext.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        btnNext.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            btnNext.BackColor = Color.FromArgb(93, 201, 237);
            btnNext.Location = new System.Drawing.Point(_BtnItemMargin.Left, _BtnItemMargin.Top);
            btnNext.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                // The page number is clamped at the total computed by the most recent
                // FillItemPanel.
                _PalItemPageNumber++;
                if (_PalItemPageNumber > _PalItemTotalPage)
                {
                    _PalItemPageNumber = _PalItemTotalPage;
                }
                FillItemPanel(fchrItemType, imgIndex, isSearchAll);

                txtSearch.Focus();
                txtSearch.TextBox.Focus();
                txtSearch.TextBox.SelectAll();
            });
            var pnNext = new Panel
            {
                Width = btnNext.Width + _BtnItemMargin.Left + _BtnItemMargin.Right,
                Height = btnNext.Height + _BtnItemMargin.Top * 2,
                Location = location
            };
            pnNext.Controls.Add(btnNext);
            return pnNext;
        }


        /// <summary>
        /// 每个商品类别的panel
        /// </summary>
        /// <param name="drItemType"></param>
        /// <param name="imgIndex"></param>
        /// <param name="location"></param>
        /// <returns></returns>
        private Panel GetbtnItemTypePanel(DataRow drItemType, int imgIndex, Point location)
        {
            // Builds one category button and its container. Font and size come from the
            // ItemType/Button template node, and FontStyle must be a FontStyle enum name or
            // Enum.Parse throws.
            string xmlFontFamily = "微软雅黑";
            float xmlFontSize = 10.5F;
            FontStyle xmlFontStyle = FontStyle.Bold; ;
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                if (nd != null)
                {
                    if (nd.Attributes["FontSize"] != null)
                    {
                        xmlFontSize = (float)Convert.ToDecimal(nd.Attributes["FontSize"].Value);
                    }
                    if (nd.Attributes["FontFamily"] != null)
                    {
                        xmlFontFamily = nd.Attributes["FontFamily"].Value;
                    }
                    if (nd.Attributes["FontStyle"] != null)
                    {
                        object obj = Enum.Parse(typeof(FontStyle), nd.Attributes["FontStyle"].Value);
                        xmlFontStyle = (FontStyle)obj;
                    }
                }
            }

            string fchrItemType = drItemType["fchrItemType"].ToString();
            string fchrItemTypeName = drItemType["fchrItemTypeName"].ToString();
            int fintLevel = int.Parse(drItemType["fintLevel"].ToString());
            UButton btnItemType = new UButton();
            btnItemType.Font = new Font(xmlFontFamily, xmlFontSize, xmlFontStyle, System.Drawing.GraphicsUnit.Point, 134);
            btnItemType.ForeColor = System.Drawing.Color.Black;
            btnItemType.TextWrap = false;
            btnItemType.Text = fchrItemTypeName;
            btnItemType.BackColor = System.Drawing.Color.FromArgb(193, 229, 241);
            btnItemType.BorderColor = System.Drawing.Color.FromArgb(193, 193, 193);
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        btnItemType.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        btnItemType.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            // The Tag format is type|level|imgIndex, and the search TextChanged handler reads it;
            // for example 0102|2|1.
            btnItemType.Tag = string.Format("{0}|{1}|{2}", fchrItemType, fintLevel, imgIndex);
            btnItemType.TabStop = false;
            btnItemType.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                //常用不选中
                if (btnSelectedItemType != null && !btnSelectedItemType.Text.Equals("常用"))
                {
                    btnSelectedItemType.ForeColor = Color.Black;
                    btnSelectedItemType.BackColor = Color.FromArgb(193, 229, 241);
                    btnSelectedItemType.BorderColor = Color.FromArgb(193, 193, 193);
                }

                // Second-row paging restarts at page 1 for the new category.
                _PalItemTypeRows = 1;
                _PalItemTypeCols = 1;
                _PalItemTypePageSize = 1;
                _PalItemTypeTotalPage = 1;
                _PalItemTypePageNumber = 1;
                _PalItemTypeTotalRecord = 1;

                //下级按钮翻到第一页
                isSearchAll = false;
                // This runs before btnSelectedItemType is reassigned. If the text was non-empty,
                // the TextChanged handler sees the previous selection and briefly shows the
                // Commonly view, and the fills below then replace it.
                txtSearch.TextBox.Text = "";
                _PalItemPageNumber = 1;
                btnSelectedItemType = btnItemType;
                btnItemType.BackColor = Color.FromArgb(93, 201, 237);
                btnItemType.ForeColor = System.Drawing.Color.White;
                // Within the clicked button's own row, its container gets the highlight back color
                // and every other container loses its background image.
                System.Windows.Forms.Panel parent = (fintLevel == 1 ? ToplevelItemTypePanel : SecondLevelItemTypePanel);
                foreach (System.Windows.Forms.Control ctrl in parent.Controls)
                {
                    if (ctrl is Panel)
                    {
                        if (ctrl == btnItemType.Parent)
                        {
                            ctrl.BackColor = Color.FromArgb(242, 246, 252);
                        }
                        else
                        {
                            ctrl.BackgroundImage = null;
                        }
                    }
                }

                // Rebuilds the next category level and then the items under this prefix. A level-2
                // click asks for level 3: if no level-3 rows exist the rows stay as they are,
                // otherwise the level-3 buttons replace the second row.
                FillItemTypePanel(fchrItemType, fintLevel + 1, imgIndex);
                FillItemPanel(fchrItemType, imgIndex, false);
                txtSearch.Focus();
                txtSearch.TextBox.Focus();
                txtSearch.TextBox.SelectAll();
            });
            btnItemType.Location = new System.Drawing.Point(_BtnItemTypeMargin.Left, _BtnItemTypeMargin.Top);

            // The container adds the category margin on all four sides of the button.
            var pn = new Panel
            {
                AutoScroll = true,
                Width = btnItemType.Width + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right,
                Height = btnItemType.Height + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom,
                Location = location
            };
            pn.Controls.Add(btnItemType);
            return pn;
        }


        /// <summary>
        /// Builds one item button. Its click handler looks up the item's fields in the database and
        /// raises FillControl with them.
        /// </summary>
        private Panel GetbtnItemPanel(DataRow drItem, int imgIndex, Point location)
        {
            #region XML
            // Defaults used when the template has no Item/Button node or lacks an attribute.
            // IsShowPrice must be true or false for Convert.ToBoolean to accept it.
            int xmlBtnWidth = 94;
            int xmlBtnHeight = 50;
            string xmlFontFamily = "微软雅黑";
            float xmlFontSize = 10.5F;
            FontStyle xmlFontStyle = FontStyle.Bold;
            Boolean xmlIsShowPrice = false;
            string xmlFontFamilyPrice = "微软雅黑";
            float xmlFontSizePrice = 9.5F;
            FontStyle xmlFontStylePrice = FontStyle.Bold;
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/Item/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        xmlBtnWidth = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        xmlBtnHeight = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                    if (nd.Attributes["FontSize"] != null)
                    {
                        xmlFontSize = (float)Convert.ToDecimal(nd.Attributes["FontSize"].Value);
                    }
                    if (nd.Attributes["FontFamily"] != null)
                    {
                        xmlFontFamily = nd.Attributes["FontFamily"].Value;
                    }
                    if (nd.Attributes["FontStyle"] != null)
                    {
                        object obj = Enum.Parse(typeof(FontStyle), nd.Attributes["FontStyle"].Value);
                        xmlFontStyle = (FontStyle)obj;
                    }
                    if (nd.Attributes["Width"] != null)         // 设置商品按钮模板的宽度为Button类型已经定义好的宽度
                    {
                        xmlBtnWidth = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["IsShowPrice"] != null)
                    {
                        xmlIsShowPrice = Convert.ToBoolean(nd.Attributes["IsShowPrice"].Value);

                    }
                    if (nd.Attributes["FontPriceSize"] != null)
                    {
                        xmlFontSizePrice = (float)Convert.ToDecimal(nd.Attributes["FontPriceSize"].Value);
                    }
                    if (nd.Attributes["FontPriceFamily"] != null)
                    {
                        xmlFontFamilyPrice = nd.Attributes["FontPriceFamily"].Value;
                    }
                    if (nd.Attributes["FontPriceStyle"] != null)
                    {
                        object obj = Enum.Parse(typeof(FontStyle), nd.Attributes["FontPriceStyle"].Value);
                        xmlFontStylePrice = (FontStyle)obj;
                    }
                }
            }
            #endregion
            UButton btnItem = new UButton();
            btnItem.Font = new Font(xmlFontFamily, xmlFontSize, xmlFontStyle, System.Drawing.GraphicsUnit.Point);
            Font ftPrice = new Font(xmlFontFamilyPrice, xmlFontSizePrice, xmlFontStylePrice, System.Drawing.GraphicsUnit.Point);
            btnItem.TextWrap = false;
            btnItem.Width = xmlBtnWidth;
            btnItem.Height = xmlBtnHeight;
            btnItem.ForeColor = System.Drawing.Color.Black;
            btnItem.BackColor = Color.FromArgb(234, 248, 251);
            btnItem.BorderColor = Color.FromArgb(208, 240, 252);
            // With prices shown, the button is first rendered to a bitmap. The name is then drawn
            // 5 pixels from the top and the ￥-prefixed quote price at the bottom, using the
            // SysPara price format, and the bitmap becomes the background image while Text stays
            // empty.
            if (xmlIsShowPrice)
            {
                string itemName = drItem["fchrItemName"].ToString();
                string price = "￥" + Tools.GetDblColumnValue(drItem["flotQuotePrice"]).ToString(SysPara.FormatPrice());
                Bitmap bmImage = new Bitmap(btnItem.Width, btnItem.Height);
                btnItem.DrawToBitmap(bmImage, new Rectangle(0, 0, btnItem.Width, btnItem.Height));
                Brush bsh = new SolidBrush(Color.Black);
                Graphics graphic = Graphics.FromImage((Image)bmImage);
                StringFormat sftName = new StringFormat();
                sftName.Alignment = StringAlignment.Center;
                sftName.LineAlignment = StringAlignment.Near;
                StringFormat sftPrice = new StringFormat();
                sftPrice.Alignment = StringAlignment.Center;
                sftPrice.LineAlignment = StringAlignment.Far;

                graphic.DrawString(itemName, btnItem.Font, bsh, new Rectangle(0, 5, btnItem.Width, btnItem.Height), sftName);
                graphic.DrawString(price, ftPrice, bsh, new Rectangle(0, 0, btnItem.Width, btnItem.Height), sftPrice);

                btnItem.BackgroundImage = bmImage;
            }
            else
            {
                btnItem.Text = drItem["fchrItemName"].ToString();
            }
            btnItem.TabStop = false;

            // The promotion ID is read only when the item table carries a fchrPromotionID column.
            // The click closure captures it.
            string promotionID = string.Empty;
            if (drItem.Table.Columns.Contains("fchrPromotionID") && !string.IsNullOrEmpty(Tools.GetStringColumnValue(drItem["fchrPromotionID"])))
            {
                promotionID = Tools.GetStringColumnValue(drItem["fchrPromotionID"]);
            }
            btnItem.Click += new EventHandler(delegate(Object sender, EventArgs e)
            {
                // The host form can veto the add before either event fires.
                if (this.formRetail != null && !this.formRetail.CheckBeforeAddItem())
                {
                    return;
                }
                // Both event args carry the button's Name and type name. They differ only in the
                // action name, SelectFormOpenning or FillControl.
                gerenalEventAgrs evetArgs = new gerenalEventAgrs(btnItem.Name, btnItem.GetType().ToString(), "SelectFormOpenning", e);

                if (this.SelectOpenning != null)
                {
                    this.SelectOpenning(sender, evetArgs);
                    if (evetArgs.Cancel)
                    {
                        return;
                    }
                }
                evetArgs = new gerenalEventAgrs(btnItem.Name, btnItem.GetType().ToString(), "FillControl", e);

                string sep = string.Empty;

                // The ReferSet and ReferSets rows named ItemForSale define the lookup. Table 0's
                // first row names the source table, and each ReferSets row adds one column with
                // its alias. At least one ReferSet row must exist, because Rows[0] is read.
                string strSQL = string.Format("SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK)  WHERE fchrReferName='{0}'", "ItemForSale");
                using (var conn = new SqlConnection(Tools.GetStringSysPara("SysConn")))
                {

                    DataSet ds = SqlAccess.ExecuteDataset(conn, CommandType.Text, strSQL);


                    StringBuilder sbField = new StringBuilder();
                    // The separator is empty for the first field and a comma afterwards. Example:
                    // rows (fchrItemCode, Code) and (fchrItemName, Name) build fchrItemCode AS
                    // Code,fchrItemName AS Name.
                    foreach (DataRow dr in ds.Tables[1].Rows)
                    {
                        sbField.AppendFormat("{0}{1} AS {2}", sep, dr["fchrFieldName"], dr["fchrDescription"]);
                        if (sep == string.Empty)
                        {
                            sep = ",";
                        }
                    }


                    // Single quotes in the item ID are doubled for the SQL literal.
                    strSQL = string.Format("SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemID='{2}'", sbField, ds.Tables[0].Rows[0]["fchrTableName"], drItem["fchrItemID"].ToString().Replace("'", "''"));

                    DataSet dsReply = new DataSet("Root");


                    //促销后商品，多行
                    if (string.IsNullOrEmpty(promotionID))
                    {
                        // Without a promotion, the ReferSet query fills the Root table with the
                        // item's row.
                        SqlAccess.FillDataset(conn, CommandType.Text, strSQL, dsReply, "Root");
                    }
                    else
                    {
                        // With a promotion, ViewItemForPromotion is queried instead. The promotion
                        // value is inserted as a raw WHERE condition, so it must itself be a valid
                        // SQL predicate, and up to 20 rows come back ordered by fintTeamNum and
                        // item code.
                        strSQL = string.Format("SELECT TOP 20 fchritemid AS 存货id,fchrbarcode AS 条码,fbitfree1 AS 启用自由项1,fbitfree2 AS 启用自由项2,fbitfree3 AS 启用自由项3,fbitfree4 AS 启用自由项4,fbitfree5 AS 启用自由项5,fbitfree6 AS 启用自由项6,fbitfree7 AS 启用自由项7,fbitfree8 AS 启用自由项8,fbitfree9 AS 启用自由项9,fbitfree10 AS 启用自由项10,fchritemcode AS 存货编码,fchritemname AS 存货名称,fchrunitname AS 计量单位,fchrlevel AS 药品等级,fchrproducingarea AS 产地,\r\n                        fbitotc AS 是否非处方药,fintSerialNoLen AS 序列号长度,fbitbatch AS 是否批次管理,flotquoteprice AS 零售价,fbitserialno AS 是否序列号管理,fintvaliddays AS 有效天数,fbitspecial AS 是否特殊商品,fbitvalidday AS 是否有效期管理,fchraddcode AS \r\n                        助记码,flotrealprice AS 分摊价格,fchrPromotionID AS 促销ID,fbitFitWholeFavorable AS 是否适用整单折,fintTeamNum AS 成员项,fbitDiscount AS 是否适用折扣卡,ftinPromotionType AS 促销类型,ftinItemModel AS 商品模式,ftinCounterId AS \r\n                        联营专柜ID,isnull(fbitUse,0) AS 是否被引用,fchrSpec AS 规格型号,fchrItemCDef1 AS fchrItemCDef1,fchrItemCDef2 AS fchrItemCDef2,fchrItemCDef3 AS fchrItemCDef3,fchrItemCDef4 AS fchrItemCDef4,fchrItemCDef5 AS fchrItemCDef5,fchrItemCDef6 AS \r\n                        fchrItemCDef6,fchrItemCDef7 AS fchrItemCDef7,fchrItemCDef8 AS fchrItemCDef8,fchrItemCDef9 AS fchrItemCDef9,fchrItemCDef10 AS fchrItemCDef10,fchrItemCDef11 AS fchrItemCDef11,fchrItemCDef12 AS fchrItemCDef12,fchrItemCDef13 AS \r\n                        fchrItemCDef13,fchrItemCDef14 AS fchrItemCDef14,fchrItemCDef15 AS fchrItemCDef15,fchrItemCDef16 AS fchrItemCDef16,fchrItemTypeName AS fchrItemTypeName,fchrItemType AS 商品类别编码, \r\n                         dbo.f_GetOutPosName(fchritemid) AS 货位名称,dbo.f_GetOutPosID(fchritemid) AS 货位ID,fbitIsGiftToken,fintProcess,isnull(fbitVIP,0) AS 是否适用VIP卡,fbitIsStoredCard,fintBackRule  \r\n                        FROM ViewItemForPromotion WHERE {0} AND fchrItemID='{1}' ORDER BY fintTeamNum,fchritemcode ", promotionID, drItem["fchrItemID"].ToString().Replace("'", "''"));
                        SqlAccess.FillDataset(conn, CommandType.Text, strSQL, dsReply, "Root");
                    }
                    
                    // The dataset and its table are both named Root, so GetXml returns <Root> …
                    // </Root>. Substring(6, Length - 13) cuts the 6-character opening tag and the
                    // 7-character closing tag, leaving only the row elements.
                    string itemInfoXml = dsReply.GetXml();
                    evetArgs.Xml = itemInfoXml.Substring(6, itemInfoXml.Length - 13).Trim();
                    // Both datasets are cleared and disposed inside the using block, before
                    // FillControl runs.
                    dsReply.Clear();
                    dsReply.Dispose();
                    ds.Clear();
                    ds.Dispose();

                    if (this.FillControl != null)
                    {
                        this.FillControl(sender, evetArgs);
                    }
                }
                //判断是否需要自动跳转到下一行录入，以及是否外接触摸时不需要跳转
                if (Tools.GetBoolSysPara("AutoJumpNextLine") && !Tools.GetBoolSysPara("IsTouchPanel"))
                {
                    // This runs only when AutoJumpNextLine is on and touch-panel mode is off: the
                    // keyboard is hidden and the search box is focused for the next entry.
                    KeyboardControl.Hide();
                    txtSearch.Focus();
                    txtSearch.TextBox.Focus();
                    txtSearch.TextBox.SelectAll();
                }
            });
            btnItem.Location = new System.Drawing.Point(_BtnItemMargin.Left, _BtnItemMargin.Top);

            // The container adds the left and right margins to the width and twice the top margin
            // to the height, the same step FillItemPanel uses between rows.
            var pn = new Panel
            {
                Location = location,
                Width = btnItem.Width + _BtnItemMargin.Left + _BtnItemMargin.Right,
                Height = btnItem.Height + _BtnItemMargin.Top * 2
            };
            pn.Controls.Add(btnItem);
            return pn;
        }
        /// <summary>
        /// 填充商品类别panel
        /// </summary>
        public void FillItemTypePanel(string fchrItemType, int fintLevel, int imgIndex)
        {
            // The template's single Margin value sets all four category margins.
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Margin"] != null)
                    {
                        this._BtnItemTypeMargin.Left = Convert.ToInt32(nd.Attributes["Margin"].Value);
                        this._BtnItemTypeMargin.Top = Convert.ToInt32(nd.Attributes["Margin"].Value);
                        this._BtnItemTypeMargin.Right = Convert.ToInt32(nd.Attributes["Margin"].Value);
                        this._BtnItemTypeMargin.Bottom = Convert.ToInt32(nd.Attributes["Margin"].Value);
                    }
                    if (nd.Attributes["Width"] != null)
                    {
                        this._BtnItemTypeWidth = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        this._BtnItemTypeHeight = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            int itemControlTop = 0;
            int itemControlLeft = 0;
            int row = 0, col = 0;
            // Category buttons per row. Example: a width of 423, a button width of 78 and margins
            // of 4 give 423 / 86 = 4.
            int paginglen = ItemTypePanel.Width / (this._BtnItemTypeWidth + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right);
            DataRow[] drItemTypes = GetDataItemTypes(fchrItemType, fintLevel);
            // No rows at level 2 collapses the second row. At any other level nothing changes.
            if (drItemTypes.Length == 0)
            {
                if (fintLevel == 2)
                {
                    this.SecondLevelItemTypePanel.Height = 0;
                    this.ItemTypePanel.Height = ToplevelItemTypePanel.Height;
                }
                return;
            }

            // The second row is cleared before either branch runs, at level 1 and at deeper levels
            // too.
            this.SecondLevelItemTypePanel.Controls.Clear();
            // Level 2 sizes the second row from the count and hands placement to the paged filler.
            // Example: 7 subcategories, 4 per row, a height of 43 and margins of 4 give ceil(7 /
            // 4) = 2 rows, so 2 * 43 + 4 + 4 + 2 = 96 pixels.
            if (fintLevel == 2)
            {
                //根据要添加的按钮个数确定二级panel高度，一级panel高度在设置界面里固定
                this.SecondLevelItemTypePanel.Height = Convert.ToInt32(Math.Ceiling(Convert.ToDecimal(drItemTypes.Length) / Convert.ToDecimal(paginglen))) * this._BtnItemTypeHeight + this._BtnItemTypeMargin.Top + this._BtnItemTypeMargin.Bottom + 2;
                ItemTypePanel.Height = ToplevelItemTypePanel.Height + SecondLevelItemTypePanel.Height;
                FillItemTypePanelForPage(fchrItemType, drItemTypes, imgIndex, false);
                return;
            }
            else
            {
                // Level 1 reserves slot 1 for the Commonly button, so there is one slot more than
                // categories and category rows start at drItemTypes[i - 2].
                int llen = drItemTypes.Length;
                if (fintLevel == 1)
                {
                    llen += 1;
                }
                Panel pn = new Panel();
                for (int i = 1; i <= llen; i++)
                {
                    // 快捷显示商品类别个数不根据设置中的一级行，一级列显示
                    if (i % paginglen == 0)
                    {
                        // Slot i is 1-based and maps to a row and column. With 4 per row, i = 4 is
                        // row 1, column 4, and i = 5 is row 2, column 1.
                        row = i / paginglen;
                        col = paginglen;
                    }
                    else
                    {
                        row = i / paginglen + 1;
                        col = i % paginglen;
                    }
                    // 自定义快捷按钮内容大小为xml定义中的大小
                    itemControlLeft = _BtnItemTypeMargin.Left + (this._BtnItemTypeWidth + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right) * (col - 1);
                    // The left edge is one margin plus one full step per earlier column. The top
                    // is one full step per earlier row, starting at 0 inside the row panel.
                    itemControlTop = (this._BtnItemTypeHeight + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom) * (row - 1);
                    // The Commonly button takes its font and size from the category template node
                    // but keeps its own colors. Its Tag has an empty type, so a search started
                    // from it refills the grid with no category.
                    if (i == 1 && fintLevel == 1)
                    {

                        string xmlFontFamily = "微软雅黑";
                        float xmlFontSize = 10.5F;
                        FontStyle xmlFontStyle = FontStyle.Bold;
                        if (this.ItemSetTemplate != null)
                        {
                            XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                            if (nd != null)
                            {
                                if (nd.Attributes["FontSize"] != null)
                                {
                                    xmlFontSize = (float)Convert.ToDecimal(nd.Attributes["FontSize"].Value);
                                }
                                if (nd.Attributes["FontFamily"] != null)
                                {
                                    xmlFontFamily = nd.Attributes["FontFamily"].Value;
                                }
                                if (nd.Attributes["FontStyle"] != null)
                                {
                                    object obj = Enum.Parse(typeof(FontStyle), nd.Attributes["FontStyle"].Value);
                                    xmlFontStyle = (FontStyle)obj;
                                }
                            }
                        }
                        btnCommonly.Font = new Font(xmlFontFamily, xmlFontSize, xmlFontStyle, System.Drawing.GraphicsUnit.Point);
                        btnCommonly.ForeColor = Color.FromArgb(130, 48, 15);
                        btnCommonly.BorderColor = Color.FromArgb(224, 175, 142);
                        btnCommonly.BackColor = Color.FromArgb(240, 223, 153);
                        if (this.ItemSetTemplate != null)
                        {
                            XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                            if (nd != null)
                            {
                                if (nd.Attributes["Width"] != null)
                                {
                                    btnCommonly.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                                }
                                if (nd.Attributes["Height"] != null)
                                {
                                    btnCommonly.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                                }
                            }
                        }
                        btnCommonly.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0307;

                        btnCommonly.Tag = string.Format("{0}|{1}|{2}", "", fintLevel, imgIndex);
                        btnCommonly.TabStop = false;
                        // Selecting Commonly restores the previous button's colors and clears the
                        // search. It then marks its own container with the highlight image,
                        // collapses the second row and fills the grid with the commonly used
                        // items.
                        btnCommonly.Click += new EventHandler(delegate(Object sender, EventArgs args)
                        {

                            #region change color
                            //常用不选中
                            if (btnSelectedItemType != null && !btnSelectedItemType.Text.Equals("常用"))
                            {
                                btnSelectedItemType.ForeColor = Color.Black;
                                btnSelectedItemType.BackColor = Color.FromArgb(193, 229, 241);
                                btnSelectedItemType.BorderColor = Color.FromArgb(193, 193, 193);
                            }
                            #endregion
                            //下级按钮翻到第一页
                            isSearchAll = false;
                            txtSearch.TextBox.Text = "";
                            _PalItemPageNumber = 1;
                            btnSelectedItemType = btnCommonly;
                            foreach (System.Windows.Forms.Control ctrl in this.ToplevelItemTypePanel.Controls)
                            {
                                if (ctrl is Panel)
                                {
                                    if (ctrl == btnCommonly.Parent)
                                    {
                                        ctrl.BackgroundImage = Resources.spFirLevel_bg_h;
                                    }
                                    else
                                    {
                                        ctrl.BackgroundImage = null;
                                    }
                                }
                            }
                            this.SecondLevelItemTypePanel.Controls.Clear();
                            this.SecondLevelItemTypePanel.Height = 0;
                            this.ItemTypePanel.Height = ToplevelItemTypePanel.Height;
                            FillItemPanel("", imgIndex, false);
                        });
                        btnCommonly.Location = new System.Drawing.Point(_BtnItemTypeMargin.Left, _BtnItemTypeMargin.Top);

                        pn.Width = btnCommonly.Width + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right;
                        pn.Height = btnCommonly.Height + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom;
                        pn.Location = new System.Drawing.Point(itemControlLeft, itemControlTop);
                        pn.Controls.Add(btnCommonly);
                        // The Commonly container starts highlighted, matching the click that Shown
                        // performs right after Init.
                        pn.BackgroundImage = Resources.spFirLevel_bg_h;
                        ToplevelItemTypePanel.Controls.Add(pn);
                    }
                    else
                    {
                        DataRow item = (fintLevel == 1 ? drItemTypes[i - 2] : drItemTypes[i - 1]);
                        if (fintLevel == 1)
                        {
                            // 修改背景色与xml设置的商品分层样式一致
                            imgIndex = (i - 2) % _BtnItemTypeBgImgs.Length;
                            // At level 1, each category's image index is its position modulo 4.
                            // Deeper levels pass on the index inherited from the parent category.
                            pn = GetbtnItemTypePanel(item, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop));
                            ToplevelItemTypePanel.Controls.Add(pn);
                        }
                        else
                        {
                            pn = GetbtnItemTypePanel(item, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop));
                            SecondLevelItemTypePanel.Controls.Add(pn);
                        }
                    }
                }
                // The row height is the last slot's top plus its container height, so the panel is
                // exactly as tall as the rows it uses. At level 1 the second row is also
                // collapsed.
                if (fintLevel == 1)
                {
                    ToplevelItemTypePanel.Height = itemControlTop + pn.Height;
                    this.SecondLevelItemTypePanel.Height = 0;
                    this.ItemTypePanel.Height = ToplevelItemTypePanel.Height;
                }
                else
                {
                    SecondLevelItemTypePanel.Height = itemControlTop + pn.Height;
                    ItemTypePanel.Height = ToplevelItemTypePanel.Height + SecondLevelItemTypePanel.Height;
                }
            }
        }

        /// <summary>
        /// 填充商品panel
        /// </summary>
        /// <param name="fchrItemType"></param>
        /// <param name="imgIndex"></param>
        private void FillItemPanel(string fchrItemType, int imgIndex, bool isFillAll)
        {
            // 快捷商品按钮显示为xml中设置的大小
            if (this.ItemSetTemplate != null)
            {
                // When Margin is present, TopMargin must be present too, or reading its Value
                // fails. Margin also sets the left, right and bottom margins.
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/Item/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Margin"] != null)
                    {
                        this._BtnItemMargin.Left = Convert.ToInt32(nd.Attributes["Margin"].Value);
                        this._BtnItemMargin.Top = Convert.ToInt32(nd.Attributes["TopMargin"].Value);
                        this._BtnItemMargin.Right = Convert.ToInt32(nd.Attributes["Margin"].Value);
                        this._BtnItemMargin.Bottom = Convert.ToInt32(nd.Attributes["Margin"].Value);
                    }
                    if (nd.Attributes["Width"] != null)
                    {
                        this._BtnItemWidth = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        this._BtnItemHeight = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            // Clearing first means every return below leaves the grid empty unless the hint is
            // added.
            this.ItemPanel.Controls.Clear();
            int itemControlTop = 0;
            int itemControlLeft = 0;
            int row = 0, col = 0;
            // 快捷显示商品最大显示个数不由设置的行列决定
            int paginglen = ItemPanel.Width / (this._BtnItemWidth + _BtnItemMargin.Left + _BtnItemMargin.Right);
            bool isFindCommonly = false;
            // An empty category selects the Commonly list, unless isFillAll is set, which searches
            // all items instead.
            if (String.IsNullOrEmpty(fchrItemType))
            {
                isFindCommonly = true;
            }
            DataRow[] drItems = null;
            if (isFillAll)
            {
                drItems = GetDataItems("");
            }
            else if (isFindCommonly)
            {
                drItems = GetDataCommonlyUsedItems();
            }
            else
            {
                drItems = GetDataItems(fchrItemType);
            }

            // The hint appears only when the category is empty and no commonly used list is
            // configured at all, which includes a fruitless search started from the Commonly view.
            // Any other empty result leaves the grid blank.
            if (drItems.Length == 0)
            {
                if (isFindCommonly && commonlyUsedItems == "")
                {
                    // If the hint is wider than the panel minus 5 pixels, it switches to a
                    // 10-point regular font, a fixed width and a height of 60; otherwise it is
                    // centered. Its top centers it in the space between the category rows and the
                    // search bar.
                    Size strSize = this.CreateGraphics().MeasureString(lblInfo.Text, lblInfo.Font).ToSize();
                    if (ItemPanel.Width - 5 < strSize.Width)
                    {
                        lblInfo.AutoSize = false;
                        this.lblInfo.Font = new System.Drawing.Font("微软雅黑", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
                        lblInfo.Width = ItemPanel.Width - 5;
                        lblInfo.Height = 60;
                        lblInfo.Location = new System.Drawing.Point(5, (MainPanel.Height - this.ItemTypePanel.Height - this.SearchPanel.Height - strSize.Height) / 2 + this.ItemTypePanel.Height);
                    }
                    else
                    {
                        lblInfo.Location = new System.Drawing.Point((ItemPanel.Width - strSize.Width) / 2, (MainPanel.Height - this.ItemTypePanel.Height - this.SearchPanel.Height - strSize.Height) / 2 + this.ItemTypePanel.Height);
                    }
                    this.ItemPanel.Controls.Add(lblInfo);
                }
                return;
            }

            // Rows fit the height left after the search bar, the category rows and the ingredient
            // strip, and columns fit the width. Example: 588 - 31 - 204 - 26 = 327, and 327 / (43
            // + 8) gives 6 rows; with 4 columns a page has 24 slots.
            _PalItemRows = (MainPanel.Height - this.SearchPanel.Height - this.ItemTypePanel.Height - flowLayoutPanel1.Height) / (this._BtnItemHeight + _BtnItemMargin.Top * 2);
            _PalItemCols = ItemPanel.Width / (this._BtnItemWidth + _BtnItemMargin.Left + _BtnItemMargin.Right);
            _PalItemTotalRecord = drItems.Length;
            _PalItemPageSize = _PalItemRows * _PalItemCols;
            // Paging scheme for S slots: the first page shows S - 1 items and Next, middle pages
            // show Prev, S - 2 items and Next, and the last page shows Prev and the rest.
            if (_PalItemTotalRecord <= _PalItemPageSize)
            {
                _PalItemTotalPage = 1;
            }
            else
            {
                // Example with S = 12 and 30 items: 30 - 11 = 19 and 19 % 10 = 9, so 19 / 10 + 2 =
                // 3 pages holding 11, 10 and 9 items. A remainder of 0 or 1 fits on the last page,
                // which has no Next slot: 22 items give 11 % 10 = 1 and 2 pages.
                int modLeft = (_PalItemTotalRecord - (_PalItemPageSize - 1)) % (_PalItemPageSize - 2);
                if (modLeft <= 1)
                {
                    _PalItemTotalPage = (_PalItemTotalRecord - (_PalItemPageSize - 1)) / (_PalItemPageSize - 2) + 1;
                }
                else
                {
                    _PalItemTotalPage = (_PalItemTotalRecord - (_PalItemPageSize - 1)) / (_PalItemPageSize - 2) + 2;
                }
            }
            bool isPreviousPage = true;
            bool isNextPage = true;
            int recordStart = 0;
            int recordEnd = 0;
            // The record range depends on which page is shown. For any later page n, the start is
            // (S - 1) + (n - 2)(S - 2); with S = 12, page 2 starts at item 11 and page 3 at item
            // 21.
            if (_PalItemPageNumber == 1)
            {
                recordStart = 0;
                recordEnd = _PalItemPageSize - 1;
                if (_PalItemTotalPage == 1)
                {
                    isPreviousPage = false;
                    isNextPage = false;
                    recordEnd = _PalItemTotalRecord - 1;
                }
                else
                {
                    isPreviousPage = false;
                    isNextPage = true;
                }
            }
            else if (_PalItemPageNumber == _PalItemTotalPage)
            {
                recordStart = (_PalItemPageSize - 1) + (_PalItemPageNumber - 2) * (_PalItemPageSize - 2);
                recordEnd = _PalItemTotalRecord - 1;
                isPreviousPage = true;
                isNextPage = false;
            }
            else
            {
                recordStart = (_PalItemPageSize - 1) + (_PalItemPageNumber - 2) * (_PalItemPageSize - 2);
                recordEnd = recordStart + _PalItemPageSize - 2;
                isPreviousPage = true;
                isNextPage = true;
            }
            int startPage = recordStart;
            // Slot loop: slot 1 is Prev when a previous page exists, slot S is Next when a later
            // page exists, and every other slot takes the next record.
            for (int i = 1; i <= _PalItemPageSize; i++)
            {

                // 快捷显示商品最大显示个数不由设置的行列决定
                if (i % paginglen == 0)
                {
                    row = i / paginglen;
                    col = paginglen;
                }
                else
                {
                    row = i / paginglen + 1;
                    col = i % paginglen;
                }
                // 快捷商品按钮显示为xml中设置的大小
                itemControlLeft = _BtnItemMargin.Left + (this._BtnItemWidth + _BtnItemMargin.Left + _BtnItemMargin.Right) * (col - 1);
                // Rows start below ItemTypePanel.Bottom and step by the button height plus twice
                // the top margin.
                itemControlTop = this.ItemTypePanel.Bottom + _BtnItemMargin.Top + (this._BtnItemHeight + _BtnItemMargin.Top * 2) * (row - 1);
                //用来查找商品类别，并根据此设置商品按钮的背景图片，但如果是fillall，那么商品中必须有cItemType(添加流程like点击button调用的fillcontrol方法做了处理)
                //由于几种商品查询，所以增加判断语句,在常用中
                if (isFindCommonly || isFillAll)
                {
                    // In the Commonly and search views, items come from mixed categories, so each
                    // button's image index comes from its own top-level prefix. Example: with a
                    // prefix length of 2, type 010203 maps to 01 and the index recorded for 01. A
                    // shorter code permanently shortens the prefix length for later fills.
                    string cItemType = drItems[startPage]["fchrItemType"].ToString();
                    if (cItemType.Length < this.topItemTypeLen)
                    {
                        this.topItemTypeLen = cItemType.Length;
                    }
                    string topItemType = cItemType.Substring(0, topItemTypeLen);
                    if (this.topItemTypeImgIndexs.ContainsKey(topItemType))
                    {
                        imgIndex = this.topItemTypeImgIndexs[topItemType];
                    }
                }
                if (i == 1)
                {
                    if (isPreviousPage)
                    {
                        ItemPanel.Controls.Add(GetbtnPreviousPanel(fchrItemType, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                    else
                    {
                        ItemPanel.Controls.Add(GetbtnItemPanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                }
                else if (i == _PalItemPageSize)
                {
                    if (isNextPage)
                    {
                        ItemPanel.Controls.Add(GetbtnNextPanel(fchrItemType, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                    else
                    {
                        ItemPanel.Controls.Add(GetbtnItemPanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                }
                else
                {
                    ItemPanel.Controls.Add(GetbtnItemPanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                }
                // Stops once the page's last record is placed. On pages with Next, the loop
                // instead ends at slot S.
                if (startPage > recordEnd)
                {
                    break;
                }
            }
        }

        #endregion

        /// <summary>
        /// Draws white lines along the top edge of the top category row and along its bottom pixel
        /// row, across the form's width.
        /// </summary>
        private void FirstItemTypePanel_Paint(object sender, PaintEventArgs e)
        {
            using (Pen topBorder = new Pen(Color.White))
            {
                
                e.Graphics.DrawLine(topBorder, 0, 0, this.Width - 1, 0);
                e.Graphics.DrawLine(topBorder, 0, this.ToplevelItemTypePanel.Height - 1, this.Width - 1, this.ToplevelItemTypePanel.Height - 1);

            }
        }

        /// <summary>
        /// Init runs here, after Load has built the ingredient strip. The simulated click needs the
        /// Commonly handler that Init wires, and it opens the picker on the Commonly view.
        /// </summary>
        private void UFrmItemPicker_Shown(object sender, EventArgs e)
        {
            this.Init();
            this.btnCommonly.PerformClick();


        }
        /// <summary>
        /// 翻到上一页的button panel
        /// </summary>
        /// <param name="fchrItemType"></param>
        /// <param name="imgIndex"></param>
        /// <param name="location"></param>
        /// <returns></returns>
        private Panel GetbtnItemTypePanelPre(string fchrItemType, int fintLevel, int imgIndex, Point location)
        {
            // Previous-page slot for the second category row. Its four-part Tag starts with
            // Pre@#*, so the search handler does nothing while this button is the selection.
            UButton btnItemType = new UButton();
            btnItemType.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            btnItemType.ForeColor = Color.FromArgb(255, 255, 255);
            btnItemType.TextWrap = false;
            btnItemType.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0305;
            btnItemType.BorderColor = Color.FromArgb(193, 193, 193);
            btnItemType.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnItemType.TextImagePadding = 2;
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        btnItemType.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        btnItemType.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            btnItemType.Tag = string.Format("Pre@#*|{0}|{1}|{2}", fchrItemType, fintLevel, imgIndex);
            btnItemType.TabStop = false;
            btnItemType.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                //下级按钮翻到第一页
                isSearchAll = false;
                txtSearch.TextBox.Text = "";
                _PalItemPageNumber = 1;
                btnSelectedItemType = btnItemType;

                // The click clears the search and resets item paging. It then steps back one
                // category page, never below 1, and redraws the second row from the same prefix
                // and level.
                _PalItemTypePageNumber--;

                if (_PalItemTypePageNumber <= 0)
                {
                    _PalItemTypePageNumber = 1;
                }

                DataRow[] drItemTypes = GetDataItemTypes(fchrItemType, fintLevel);
                FillItemTypePanelForPage(fchrItemType, drItemTypes, imgIndex, false);
            });
            btnItemType.Location = new Point(_BtnItemTypeMargin.Left, _BtnItemTypeMargin.Top);

            var pn = new Panel
            {
                AutoScroll = true,
                Width = btnItemType.Width + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right,
                Height = btnItemType.Height + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom,
                Location = location,
                BackColor = Color.FromArgb(93, 201, 237)
            };
            pn.Controls.Add(btnItemType);
            return pn;
        }

        /// <summary>
        /// 翻到下一页的button panel
        /// </summary>
        /// <param name="fchrItemType"></param>
        /// <param name="imgIndex"></param>
        /// <param name="location"></param>
        /// <returns></returns>
        private Panel GetbtnItemTypePanelNext(string fchrItemType, int imgIndex, Point location)
        {
            // Always pages level 2, whereas the previous-page builder takes the level as a
            // parameter.
            int fintLevel = 2;
            UButton btnItemType = new UButton();
            btnItemType.Font = new Font("微软雅黑", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            btnItemType.ForeColor = System.Drawing.Color.FromArgb(255, 255, 255);
            btnItemType.TextWrap = false;
            btnItemType.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0306;
            btnItemType.BorderColor = Color.FromArgb(193, 193, 193);
            btnItemType.TextImageRelation = TextImageRelation.TextBeforeImage;
            btnItemType.TextImagePadding = 2;
            if (this.ItemSetTemplate != null)
            {
                XmlNode nd = this.ItemSetTemplate.DocumentElement.SelectSingleNode("/Root/ItemPicker/ItemType/Button");
                if (nd != null)
                {
                    if (nd.Attributes["Width"] != null)
                    {
                        btnItemType.Width = Convert.ToInt32(nd.Attributes["Width"].Value);
                    }
                    if (nd.Attributes["Height"] != null)
                    {
                        btnItemType.Height = Convert.ToInt32(nd.Attributes["Height"].Value);
                    }
                }
            }
            btnItemType.Tag = string.Format("Next@#*|{0}|{1}|{2}", fchrItemType, fintLevel, imgIndex);
            btnItemType.TabStop = false;
            btnItemType.Click += new EventHandler(delegate(Object sender, EventArgs args)
            {
                //下级按钮翻到第一页
                isSearchAll = false;
                txtSearch.TextBox.Text = "";
                _PalItemPageNumber = 1;
                btnSelectedItemType = btnItemType;

                // The page number is clamped at the total computed by the most recent
                // FillItemTypePanelForPage.
                _PalItemTypePageNumber++;
                if (_PalItemTypePageNumber > _PalItemTypeTotalPage)
                {
                    _PalItemTypePageNumber = _PalItemTypeTotalPage;
                }

                DataRow[] drItemTypes = GetDataItemTypes(fchrItemType, fintLevel);
                FillItemTypePanelForPage(fchrItemType, drItemTypes, imgIndex, false);
            });
            btnItemType.Location = new Point(_BtnItemTypeMargin.Left, _BtnItemTypeMargin.Top);

            var pn = new Panel
            {
                AutoScroll = true,
                Width = btnItemType.Width + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right,
                Height = btnItemType.Height + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom,
                Location = location,
                BackColor = Color.FromArgb(93, 201, 237)
            };
            pn.Controls.Add(btnItemType);
            return pn;
        }

        /// <summary>
        /// Places one page of second-row category buttons. It uses the same S - 1 / S - 2 paging as
        /// the item grid, and its Pre and Next buttons call back into this method.
        /// </summary>
        private void FillItemTypePanelForPage(string fchrItemType, DataRow[] drItems, int imgIndex, bool isFillAll)
        {
            this.SecondLevelItemTypePanel.Controls.Clear();
            int itemControlTop = 0;
            int itemControlLeft = 0;
            int row = 0, col = 0;
            int paginglen = SecondLevelItemTypePanel.Width / (this._BtnItemTypeWidth + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right);
            // The row is cleared first, so a null or empty input leaves the second row empty.
            if (drItems == null || drItems.Length == 0)
            {
                return;
            }

            // Rows divide the row's current height by the category button height plus twice the
            // item grid's top margin; columns use the category width and margins. Example: a page
            // size of 8 with 10 subcategories gives 10 - 7 = 3 and 3 % 6 = 3, so 0 + 2 = 2 pages:
            // the first holds 7 buttons and Next, the second Prev and the last 3.
            _PalItemTypeRows = SecondLevelItemTypePanel.Height / (this._BtnItemTypeHeight + _BtnItemMargin.Top * 2);
            _PalItemTypeCols = SecondLevelItemTypePanel.Width / (this._BtnItemTypeWidth + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right);
            _PalItemTypeTotalRecord = drItems.Length;
            _PalItemTypePageSize = _PalItemTypeRows * _PalItemTypeCols;
            if (_PalItemTypeTotalRecord <= _PalItemTypePageSize)
            {
                _PalItemTypeTotalPage = 1;
            }
            else
            {
                int modLeft = (_PalItemTypeTotalRecord - (_PalItemTypePageSize - 1)) % (_PalItemTypePageSize - 2);
                if (modLeft <= 1)
                {
                    _PalItemTypeTotalPage = (_PalItemTypeTotalRecord - (_PalItemTypePageSize - 1)) / (_PalItemTypePageSize - 2) + 1;
                }
                else
                {
                    _PalItemTypeTotalPage = (_PalItemTypeTotalRecord - (_PalItemTypePageSize - 1)) / (_PalItemTypePageSize - 2) + 2;
                }
            }
            bool isPreviousPage = true;
            bool isNextPage = true;
            int recordStart = 0;
            int recordEnd = 0;
            if (_PalItemTypePageNumber == 1)
            {
                recordStart = 0;
                recordEnd = _PalItemTypePageSize - 1;
                if (_PalItemTypeTotalPage == 1)
                {
                    isPreviousPage = false;
                    isNextPage = false;
                    recordEnd = _PalItemTypeTotalRecord - 1;
                }
                else
                {
                    isPreviousPage = false;
                    isNextPage = true;
                }
            }
            else if (_PalItemTypePageNumber == _PalItemTypeTotalPage)
            {
                recordStart = (_PalItemTypePageSize - 1) + (_PalItemTypePageNumber - 2) * (_PalItemTypePageSize - 2);
                recordEnd = _PalItemTypeTotalRecord - 1;
                isPreviousPage = true;
                isNextPage = false;
            }
            else
            {
                recordStart = (_PalItemTypePageSize - 1) + (_PalItemTypePageNumber - 2) * (_PalItemTypePageSize - 2);
                recordEnd = recordStart + _PalItemTypePageSize - 2;
                isPreviousPage = true;
                isNextPage = true;
            }
            int startPage = recordStart;
            for (int i = 1; i <= _PalItemTypePageSize; i++)
            {
                // 快捷显示商品最大显示个数不由设置的行列决定
                if (i % paginglen == 0)
                {
                    row = i / paginglen;
                    col = paginglen;
                }
                else
                {
                    row = i / paginglen + 1;
                    col = i % paginglen;
                }
                // 自定义快捷按钮内容大小为xml定义中的大小
                itemControlLeft = _BtnItemTypeMargin.Left + (this._BtnItemTypeWidth + _BtnItemTypeMargin.Left + _BtnItemTypeMargin.Right) * (col - 1);
                itemControlTop = (this._BtnItemTypeHeight + _BtnItemTypeMargin.Top + _BtnItemTypeMargin.Bottom) * (row - 1);

                // Slot 1 holds Prev whenever the page is past the first; the Pre builder is passed
                // level 2 explicitly.
                if (i == 1)
                {
                    if (isPreviousPage)
                    {
                        SecondLevelItemTypePanel.Controls.Add(GetbtnItemTypePanelPre(fchrItemType, 2, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                    else
                    {
                        SecondLevelItemTypePanel.Controls.Add(GetbtnItemTypePanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                }
                else if (i == _PalItemTypePageSize)
                {
                    if (isNextPage)
                    {
                        SecondLevelItemTypePanel.Controls.Add(GetbtnItemTypePanelNext(fchrItemType, imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                    else
                    {
                        SecondLevelItemTypePanel.Controls.Add(GetbtnItemTypePanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                    }
                }
                else
                {
                    SecondLevelItemTypePanel.Controls.Add(GetbtnItemTypePanel(drItems[startPage++], imgIndex, new System.Drawing.Point(itemControlLeft, itemControlTop)));
                }
                // As in the item grid, this ends placement after the last record of the page.
                if (startPage > recordEnd)
                {
                    break;
                }
            }

        }

        /// <summary>
        /// Ingredient groups load on Load, before Shown runs Init.
        /// </summary>
        private void UFrmItemPicker_Load(object sender, EventArgs e)
        {
            InitIngredientGroupPanel();
        }

        private void InitIngredientGroupPanel()
        {
            // Two result sets: the distinct active group names with their row number, and the
            // active ingredient rows joined to item fields. The price is the quote price of a
            // price adjustment whose date range covers now, else the item's quote price, else 0. A
            // ftinSource of 0 takes the ingredient's own name; any other value takes the item's
            // name.
            string strSql = "select distinct fchrGroupName,fintRow from Ingredient with(nolock) where ISNULL(fbitNoUsed,0) = 0 order by fintRow asc;\r\n                                " +
            "SELECT I.ftinSource,I.fchrGroupName,CASE WHEN I.ftinSource=0 THEN I.fchrIngredientName ELSE IT.fchrItemName END AS fchrIngredientName,\r\n                                           I.fintRow,I.fintColumn,CASE WHEN PriceAdjustDetail.flotQuotePrice IS NULL THEN ISNULL(IT.flotQuotePrice ,0) ELSE PriceAdjustDetail.flotQuotePrice END AS flotPrice,\r\n                                    IT.fchritemid,fchrbarcode,fbitfree1,fbitfree2,fbitfree3,fbitfree4,fbitfree5,fbitfree6,fbitfree7,fbitfree8,fbitfree9,fbitfree10,fchritemcode,\r\n                                    fchritemname,fchrunitname,fchrlevel,fchrproducingarea,fbitotc,fintSerialNoLen,fbitbatch,fbitvalidday,IT.flotquoteprice,fbitserialno,\r\n(case when isnull(fbitdiscount,0)=0 then '否' ELSE '是' end) AS fbitdiscount,\r\n                                    fintvaliddays,fchraddcode,flotVipPrice1,flotVipPrice2,flotVipPrice3,flotVipPrice4,flotVipPrice5,flotVipPrice6,\r\n(case when isnull(fbitPriceCanBeModify,0)=0 then '否' ELSE '是' end) AS PriceCanBeModify ,--ISNULL(fbitPriceCanBeModify,0) AS PriceCanBeModify,\r\n                                    (case when isnull(fbitVIP,0)=0 then '否' ELSE '是' end) AS fbitVIP,ftinItemModel,ftinCounterId,isnull(fbitUse,0) AS fbitUse,'' AS fchrBackID,fchrSpec,(CASE WHEN IT.fbitOTC = '0' THEN '否' ELSE '是' END) AS fbitShowOTC,fchrItemType,IT.fchrQuarter,IT.fchrYear,\r\n                                    IT.fbitspecial,fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,\r\n                                    CONVERT(VARCHAR(10),fchrItemCDef15,121) AS fchrItemCDef15,CONVERT(VARCHAR(10),fchrItemCDef16,121) AS fchrItemCDef16,fchrItemTypeName,fbitIsGiftToken,fbitIsStoredCard,dbo.f_SetSpecialLevels(IT.fbitspecial) AS fbitSpecialShow, \r\n                                    case when ftinItemModel=0 then null else dbo.f_GetOutPosName(IT.fchrItemID)  end AS fchrPosName, case when ftinItemModel=0 then null else dbo.f_GetOutPosID(IT.fchrItemID) end AS fchrPosID,fintProcess,fchrPrinterName,fchrTemplateName,0 AS fbitIsPrint \r\n\r\n                                    FROM Ingredient I WITH(NOLOCK) \r\n                                    LEFT JOIN ITEM IT WITH(NOLOCK) ON I.fchrItemID = IT.fchrItemID AND ISNULL(IT.fbitNoUsed,0) = 0\r\n                                    LEFT OUTER JOIN dbo.ItemType WITH(NOLOCK) ON IT.fchrItemTypeID = dbo.ItemType.fchrItemTypeID \r\n                                    LEFT OUTER JOIN dbo.PrintType WITH(NOLOCK) ON IT.fchrPrintTypeID = dbo.PrintType.fchrPrintTypeID \r\n                                    LEFT OUTER JOIN dbo.PrintTypeToPrinter WITH(NOLOCK) ON dbo.PrintTypeToPrinter.fchrPrintTypeID = dbo.PrintType.fchrPrintTypeID \r\n\t\t\t\t\t\t\t\t\tLEFT OUTER JOIN \r\n\t\t\t\t\t\t\t\t\t(\r\nSELECT fchrItemID,flotQuotePrice FROM PriceAdjust P INNER JOIN PriceAdjustDetail PAD ON P.fchrPriceAdjustID=PAD.fchrPriceAdjustID\r\nWHERE GetDate() >= fdtmStartDate AND GetDate()<fdtmEndDate AND fbitNoUsed=0 ) PriceAdjustDetail ON I.fchrItemID = PriceAdjustDetail.fchrItemID\r\n                                    WHERE ISNULL(IT.fbitNoUsed,0) = 0 AND ISNULL(I.fbitNoUsed,0) = 0 order by I.fintRow asc,I.fintColumn asc;";

            // Uses SysPara.ConnectionString, while the category and item queries use the SysConn
            // parameter.
            DataSet ds = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strSql);
            DataTable dt = ds.Tables[0];
            dtIngredients = ds.Tables[1];
            // With no groups, the strip stays hidden and IngredientGroupList stays empty.
            if (dt != null && dt.Rows.Count > 0)
            {
                IngredientGroupList = InitSquadPageData(dt);
                this.SetSquadPageBind();
                this.flowLayoutPanel1.Visible = true;
            }
        }


        /// <summary>
        /// Toggles a group. Clicking a collapsed group collapses any other expanded one, replaces p
        /// and marks this button with the 收起 prefix; clicking the expanded group restores its text
        /// and closes p. The button's Tag is groupName|row, so tagArry[0] is the group name.
        /// </summary>
        private void button7_Click(object sender, EventArgs e)
        {
            UButton btnArry = sender as UButton;
            string tag = Tools.GetStringColumnValue(btnArry.Tag);
            string[] tagArry = tag.Split('|');
            if (!btnArry.Text.StartsWith("收起"))
            {
                // Only one button carries the prefix at a time, so the search stops at the first
                // one found.
                foreach (Control button in flowLayoutPanel1.Controls)
                {
                    if (((button as UButton).Text).StartsWith("收起"))
                    {
                        (button as UButton).Text = Tools.GetStringColumnValue((button as UButton).Tag).Split('|')[0];
                        (button as UButton).BackColor = Color.FromArgb(233, 248, 251);
                        break;
                    }
                }

                // The previous p is closed and disposed before a new one is created.
                if (p != null && !p.Disposing)
                {
                    p.Close();
                    p.Dispose();
                }
                btnArry.Text = "收起" + tagArry[0];
                btnArry.BackColor = Color.FromArgb(193, 229, 241);
                p = new FormIngedirent();
                p.BackColor = Color.White;
                // Takes the chosen group's ingredient rows, ordered by column.
                DataRow[] setItemInfos = dtIngredients.Select("fchrGroupName='" + tagArry[0] + "'", "fintColumn asc");
                p.TabPageIndex = 1;
                p.drIngredients = setItemInfos;
                // The image arrays are handed over by reference, so p sees the same four slots as
                // this form.
                p._BtnItemTypeBgImgs = this._BtnItemTypeBgImgs;
                p._BtnItemTypeMouseDownBgImgs = this._BtnItemTypeMouseDownBgImgs;
                p._BtnItemMouseDownBgImgs = this._BtnItemMouseDownBgImgs;
                p.FormRetail = this.formRetail;
                p.iWidth = this.ItemPanel.Width;

                // p.p gets the screen point of the strip's top-left corner, raised by p.Height.
                p.p = this.MainPanel.PointToScreen(new System.Drawing.Point(flowLayoutPanel1.Location.X, flowLayoutPanel1.Location.Y - p.Height));
                p.ShowInTaskbar = false;
                p.ControlBox = false;

                // Shown with this form as owner.
                p.Show(this);
            }
            else
            {
                // Collapsing restores the plain group name kept in the Tag.
                btnArry.Text = tagArry[0];
                btnArry.BackColor = Color.FromArgb(233, 248, 251);
                p.Close();
                p.Dispose();
            }
        }
        /// <summary>
        /// Puts every expanded group button back to its plain text and color and closes and
        /// disposes p. With an empty strip the loop never runs, so p is not closed.
        /// </summary>
        public void CloseIngedirent()
        {
            foreach (Control button in flowLayoutPanel1.Controls)
            {
                if ((button as UButton).Text.StartsWith("收起"))
                {
                    (button as UButton).Text = Tools.GetStringColumnValue((button as UButton).Tag).Split('|')[0];
                    (button as UButton).BackColor = Color.FromArgb(233, 248, 251);
                }

                if (p != null && !p.Disposing)
                {
                    p.Close();
                    p.Dispose();
                }
            }
        }

        /// <summary>
        /// 第一组4个，之后每3个分一组
        /// </summary>
        /// <param name="objTable"></param>
        /// <returns></returns>
        private ArrayList InitSquadPageData(DataTable objTable)
        {
            // The first group takes 4 rows and each later group 3. With the Up and Down buttons
            // added by SetSquadPageBind, no strip page then holds more than five buttons. Example:
            // 9 rows give [0-3], [4-6] and [7-8], while 4 rows give one group; a trailing partial
            // group is added at the last row.
            ArrayList rowsList = new ArrayList();
            ArrayList groupList = new ArrayList();
            for (int i = 0; i < objTable.Rows.Count; i++)
            {
                if (groupList.Count == 0)
                {
                    // While no group is closed yet, the first group closes on its fourth row, at i
                    // = 3.
                    if ((i + 1) % 4 == 0)
                    {
                        rowsList.Add(objTable.Rows[i]);
                        groupList.Add(rowsList);
                        rowsList = new ArrayList();
                    }
                    else
                    {
                        rowsList.Add(objTable.Rows[i]);
                        if (i == objTable.Rows.Count - 1)
                        {
                            groupList.Add(rowsList);
                        }
                    }
                }
                else
                {
                    // After that, a group closes whenever i is a multiple of 3, so rows 4-6 and
                    // 7-9 form the next groups.
                    if (i % 3 == 0)
                    {
                        rowsList.Add(objTable.Rows[i]);
                        groupList.Add(rowsList);
                        rowsList = new ArrayList();
                    }
                    else
                    {
                        rowsList.Add(objTable.Rows[i]);
                        if (i == objTable.Rows.Count - 1)
                        {
                            groupList.Add(rowsList);
                        }
                    }
                }
            }
            return groupList;
        }

        private void btnSquadUp_Click(object sender, EventArgs e)
        {
            // Page moves are bounds-checked, and each one rebuilds the strip.
            if (this.SquadPageIndex <= 0)
            {
                return;
            }
            this.SquadPageIndex--;
            this.SetSquadPageBind();
        }

        private void btnSquadDown_Click(object sender, EventArgs e)
        {
            // Stops at the last group page.
            if (this.SquadPageIndex >= IngredientGroupList.Count - 1)
            {
                return;
            }
            this.SquadPageIndex++;
            this.SetSquadPageBind();
        }

        private void SetSquadPageBind()
        {
            // Rebuilds the strip for the current page. An Up button comes before the first group
            // when the page is past 0, and a Down button after the last group when a later page
            // exists. Each row gets a group button whose Tag is groupName|row and whose click goes
            // to button7_Click.
            ArrayList arrList = IngredientGroupList[this.SquadPageIndex] as ArrayList;
            flowLayoutPanel1.SuspendLayout();
            flowLayoutPanel1.Controls.Clear();
            for (int i = 0; i < arrList.Count; i++)
            {
                //开始加载配料群按钮
                if (IngredientGroupList.Count > 1 && i == 0 && this.SquadPageIndex > 0)
                {
                    UButton btnUp = new UButton();
                    btnUp.Name = "btnUp";
                    btnUp.BackColor = Color.FromArgb(233, 248, 251);
                    btnUp.BorderColor = Color.FromArgb(147, 230, 249);
                    btnUp.MouseDownBackColor = Color.FromArgb(233, 248, 251);
                    btnUp.Image = Resources.pageUpIcon;
                    btnUp.Size = new Size(72, 40);
                    btnUp.Margin = new Padding(2, 6, 2, 2);
                    btnUp.ForeColor = Color.Black;
                    btnUp.Click += new EventHandler(btnSquadUp_Click);

                    this.flowLayoutPanel1.Controls.Add(btnUp);
                }
                DataRow dr = arrList[i] as DataRow;
                UButton btnIngredientGroup = new UButton();
                btnIngredientGroup.Name = "btnSquad" + i;
                btnIngredientGroup.Size = new Size(72, 40);
                btnIngredientGroup.Text = dr["fchrGroupName"].ToString();
                btnIngredientGroup.Font = new Font("微软雅黑", 10.5F);
                btnIngredientGroup.ForeColor = Color.Black;
                btnIngredientGroup.Margin = new Padding(2, 6, 2, 2);
                btnIngredientGroup.HightLightForeColor = Color.Black;
                btnIngredientGroup.MouseEnter += new EventHandler(btn_MouseEnter);
                btnIngredientGroup.MouseLeave += new EventHandler(btn_MouseLeave);
                btnIngredientGroup.BackColor = Color.FromArgb(233, 248, 251);
                btnIngredientGroup.BorderColor = Color.FromArgb(147, 230, 249);
                btnIngredientGroup.MouseDownBackColor = Color.FromArgb(201, 229, 251);
                btnIngredientGroup.BackgroundImageLayout = ImageLayout.Stretch;
                btnIngredientGroup.Tag = dr["fchrGroupName"].ToString() + "|" + dr["fintRow"].ToString();
                this.flowLayoutPanel1.Controls.Add(btnIngredientGroup);
                btnIngredientGroup.Click += new EventHandler(button7_Click);
                // IndexOf finds this page's own list, so the test holds only on pages before the
                // last one.
                if (IngredientGroupList.Count > 1 && i == arrList.Count - 1 && IngredientGroupList.IndexOf(arrList) < IngredientGroupList.Count - 1)
                {
                    UButton btnDown = new UButton();
                    btnDown.Name = "btnDown";

                    btnDown.BackColor = Color.FromArgb(193, 229, 241);
                    btnDown.BorderColor = Color.FromArgb(147, 230, 249);
                    btnDown.MouseDownBackColor = Color.FromArgb(201, 229, 251);
                    btnDown.Image = Resources.pageDnIcon;
                    btnDown.Size = new Size(72, 40);
                    btnDown.Margin = new Padding(2, 6, 2, 2);
                    btnDown.ForeColor = Color.Black;
                    btnDown.Click += new EventHandler(btnSquadDown_Click);

                    this.flowLayoutPanel1.Controls.Add(btnDown);
                }
                //结束加载配料群类型按钮
            }
            flowLayoutPanel1.ResumeLayout();
        }
        private void btn_MouseLeave(object sender, EventArgs e)
        {
            UButton drIngredient = (sender as UButton);
            if (drIngredient != null)
            {
                if (drIngredient.IsHightLight)
                {
                }
            }
        }

        private void btn_MouseEnter(object sender, EventArgs e)
        {
            UButton drIngredient = (sender as UButton);
            if (drIngredient != null)
            {
                if (drIngredient.IsHightLight)
                {
                }
            }
        }

        private void SearchPanel_Paint(object sender, PaintEventArgs e)
        {
        }

        #region Define values
        /// <summary>
        /// Loaded by Init. It is null until then, and every template lookup checks for that.
        /// </summary>
        private XmlDocument ItemSetTemplate;
        /// <summary>
        /// Set by the search handler and cleared by category, Commonly and second-row paging
        /// clicks. Item paging buttons read it to repeat the same kind of fill.
        /// </summary>
        private bool isSearchAll = false;
        /// <summary>
        /// Host form. It is optional, and each call on it is guarded by a null check.
        /// </summary>
        public FormRetail formRetail;
        private int iSellState;
        private FormIngedirent p;
        private DataTable dtIngredients;
        /// <summary>
        /// Zero-based index into IngredientGroupList for the strip page on screen.
        /// </summary>
        private int SquadPageIndex;
        /// <summary>
        /// One ArrayList of group rows per strip page, as built by InitSquadPageData.
        /// </summary>
        private ArrayList IngredientGroupList = new ArrayList();
        #endregion
    }
}
