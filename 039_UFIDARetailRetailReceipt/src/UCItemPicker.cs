/*
 * Drives a touch-screen product picker that filters the DataSet given through DSTypeItem in
 * memory: table 0 holds categories and table 1 holds products. It shows three areas: a breadcrumb
 * of category levels in palTop, a page of subcategory buttons in palItemType, and a page of
 * product buttons in palItem. The Load event sizes the panels and works out how many buttons fit
 * on a page, then starts a BackgroundWorker whose progress callback loads the root level. Button
 * Tags hold "|"-separated strings (category, level, offset, caption) that the click handlers split
 * to drill down, go back or page. Picking a product reads its configured fields from the database
 * through strConn, turns the row into XML and raises FillControl.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.RetailReceipt.Styles;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    public class UCItemPicker : UserControl
    {
        #region 事件
        /// <summary>
        /// Backing delegate for FillControl; btnItem_Click invokes it with the product XML and
        /// skips it while no handler has been added.
        /// </summary>
        private CustomEventHandler fillControlHandler;
        public event CustomEventHandler FillControl
        {
            add { fillControlHandler = (CustomEventHandler)System.Delegate.Combine(fillControlHandler, value); }
            remove { fillControlHandler = (CustomEventHandler)System.Delegate.Remove(fillControlHandler, value); }
        }
        #endregion

        #region  成员变量
        /// <summary>
        /// When set, btnItem_Click first asks its CheckBeforeAddItem and does nothing if that
        /// returns false; when null the check is skipped.
        /// </summary>
        public FormRetail formRetail;
        /// <summary>
        /// Table 0 rows carry fintLevel, fchrItemType and fchrItemTypeName; table 1 rows carry
        /// fchrItemType, fchrItemID, fchrItemName and fchrPYCode. It must be set through DSTypeItem
        /// before the worker's progress callback runs, because every load calls Select on it.
        /// </summary>
        private DataSet dtSource;
        /// <summary>
        /// Whether the current category page has a back or forward arrow; LoadItemType resets both
        /// flags on each page it builds.
        /// </summary>
        private bool blItemTypeLeft;
        private bool blItemTypeRight;
        /// <summary>
        /// Same flags for the product page, reset on each LoadItem call.
        /// </summary>
        private bool blItemLeft;
        private bool blItemRight;
        /// <summary>
        /// Level of the newest breadcrumb, written at the end of LoadItemTypeLevel; it stays -1
        /// until the first load.
        /// </summary>
        private int iItemTypeLevel = -1;

        /// <summary>
        /// Buttons per line and rows per panel, found by integer division in
        /// FrmItemPickerNew_Shown; iItemTypeLineCount also caps how many breadcrumbs stay visible.
        /// </summary>
        private int iItemTypeLineCount;
        private int iItemTypeRowCount;
        private int iItemLineCount;
        private int iItemRowCount;
        /// <summary>
        /// Slots on one page (line count times row count), before any slots are given to paging
        /// arrows.
        /// </summary>
        private int iItemTypePageCount;
        private int iItemPageCount;
        private int iSellState;
        /// <summary>
        /// Breadcrumb buttons in order, root at index 0; a crumb of level n sits at index n - 1,
        /// and palTop is rebuilt from this list on every level change.
        /// </summary>
        private ArrayList btnList = new ArrayList();
        /// <summary>
        /// Connection string for the product lookup in btnItem_Click; it must be set before a
        /// product is clicked.
        /// </summary>
        public string strConn;

        /// <summary>
        /// Loading picture that is centred over the control while the worker runs and removed when
        /// it completes.
        /// </summary>
        private PictureBox picAnimation;
        #endregion

        public int SellState
        {
            get { return iSellState; }
            set { iSellState = value; }
        }

        #region  样式

        /// <summary>
        /// Style objects that supply size, font and colours for breadcrumb, product and category
        /// buttons; page-size calculations use their ButtonWidth and ButtonHeight.
        /// </summary>
        private ButtonItemLevelStyle itemLevelStyle = new ButtonItemLevelStyle();
        private ButtonItemStyle itemStyle = new ButtonItemStyle();
        private ButtonItemTypeStyle itemTypeStyle = new ButtonItemTypeStyle();
        /// <summary>
        /// Used by ShowKeyBoard and HiddenKeyBoard to split height between palTop and palItemType.
        /// </summary>
        private int itemLevelPalHeight = 32;
        public int ItemLevelPalHeight
        {
            get { return itemLevelPalHeight; }
            set { itemLevelPalHeight = value; }
        }

        private int itemTypePalHeight = 100;
        public int ItemTypePalHeight
        {
            get { return itemTypePalHeight; }
            set { itemTypePalHeight = value; }
        }

        private int itemTypeHeight = 28;
        public int ItemTypeHeight
        {
            get { return itemTypeHeight; }
            set { itemTypeHeight = value; }
        }

        private int itemTypeWidth = 88;
        public int ItemTypeWidth
        {
            get { return itemTypeWidth; }
            set { itemTypeWidth = value; }
        }

        private int itemHeight = 48;
        public int ItemHeight
        {
            get { return itemHeight; }
            set { itemHeight = value; }
        }

        private int itemWidth = 88;
        public int ItemWidth
        {
            get { return itemWidth; }
            set { itemWidth = value; }
        }

        private int itemTypeMargin = 1;
        public int ItemTypeMargin
        {
            get { return itemTypeMargin; }
            set { itemTypeMargin = value; }
        }

        private int itemMargin = 1;
        public int ItemMargin
        {
            get { return itemMargin; }
            set { itemMargin = value; }
        }

        private Hashtable hashItemColor = new Hashtable();

        #endregion

        /// <summary>
        /// ApplyUIText must follow InitializeComponent, because it overwrites the designer captions
        /// with resource strings. The minimum scroll size of one product button lets palItem scroll
        /// when it is smaller than a single button.
        /// </summary>
        public UCItemPicker()
        {
            InitializeComponent();
            ApplyUIText();
            this.palItem.AutoScrollMinSize = new Size(this.ItemWidth, this.ItemHeight);
        }

        /// <summary>
        /// Counts palTop buttons that are currently hidden, which LoadItemTypeLevel does to crumbs
        /// collapsed behind "..".
        /// </summary>
        private int GetPalTopHiddenControlsCount()
        {
            int iValue = 0;
            foreach (Control ctrl in this.palTop.Controls)
            {
                if (ctrl.Visible == false)
                {
                    iValue += 1;
                }
            }
            return iValue;
        }

        /// <summary>
        /// Rebuilds the breadcrumb for entering level iLevel of category strItemType; the root is
        /// level 1 with an empty type. Example: with crumbs [root, A, B], clicking A (level 2)
        /// removes indices 2 and 1 and appends a fresh A, giving [root, A].
        /// </summary>
        private void LoadItemTypeLevel(string strItemType, string strItemTypeName, int iLevel)
        {
            // An empty caption marks the root crumb and gets a fixed root caption; a trailing ">>"
            // is stripped from other captions.
            if (string.IsNullOrEmpty(strItemTypeName))
            {
                strItemTypeName = "根级";
            }
            else
            {
                if (strItemTypeName.EndsWith(">>"))
                {
                    strItemTypeName = strItemTypeName.Substring(0, strItemTypeName.Length - 2);
                }
            }

            // Because a crumb of level n sits at index n - 1, Controls[iLevel - 1] is the clicked
            // crumb itself. When it shows "..", only the last crumb is dropped and no new one is
            // created.
            if (this.palTop.Controls.Count > iLevel && this.palTop.Controls[iLevel - 1].Text == "..")
            {
                this.btnList.RemoveAt(this.btnList.Count - 1);
            }
            else
            {

                // Keeps the first iLevel - 1 crumbs, so re-entering the same or a shallower level
                // replaces everything from that depth on.
                for (int i = this.btnList.Count - 1; i >= iLevel - 1; i--)
                {
                    this.btnList.RemoveAt(i);
                }

                KeyboardButton btnItemType = new KeyboardButton();
                btnItemType.DefaultStartColor = System.Drawing.Color.Transparent;
                btnItemType.DefaultEndColor = System.Drawing.Color.Transparent;
                btnItemType.Size = new Size(this.itemLevelStyle.ButtonWidth, this.itemLevelStyle.ButtonHeight);
                btnItemType.Font = this.itemLevelStyle.ButtonFont;
                btnItemType.Margin = new Padding(this.ItemTypeMargin);
                btnItemType.Text = string.Format("{0}", strItemTypeName);
                btnItemType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;

                btnItemType.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
                btnItemType.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.btnItemLevel;
                btnItemType.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
                // New crumbs always store offset 0, so clicking a crumb reopens its categories
                // from the first page.
                btnItemType.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, 0, btnItemType.Text);
                btnItemType.Click += new System.EventHandler(this.btnItemType_Click);
                this.btnList.Add(btnItemType);
            }

            // palTop is cleared and refilled from btnList so the display order matches the list.
            this.palTop.Controls.Clear();
            this.palTop.Controls.AddRange((Control[])this.btnList.ToArray(typeof(Control)));

            // Number of crumbs that do not fit on one line. Example: with a line count of 4 and 6
            // crumbs, 2 must be hidden.
            int iHidenCount = this.btnList.Count - this.iItemTypeLineCount;
            //显示隐藏控件
            for (int i = 1; i < this.palTop.Controls.Count; i++)
            {
                if (this.palTop.Controls[i].Text == "..")
                {
                    this.palTop.Controls[i].Text = this.palTop.Controls[i].Tag.ToString().Split('|')[3];
                }
                if (!this.palTop.Controls[i].Visible)
                {
                    this.palTop.Controls[i].Visible = true;
                }
            }

            // Hides the crumbs just after the root and turns the next one into ".."; with the
            // example above, indices 1 and 2 are hidden, index 3 reads "..", and indices 0, 4 and
            // 5 show normally. The root at index 0 is never hidden.
            if (iHidenCount > 0)
            {
                for (int i = 0; i < iHidenCount; i++)
                {
                    this.palTop.Controls[i + 1].Visible = false;
                }
                this.palTop.Controls[iHidenCount + 1].Text = "..";
            }
            else
            {
                // With nothing to hide, any crumb still hidden is shown and a ".." after it gets
                // its caption back.
                for (int i = 1; i < this.palTop.Controls.Count; i++)
                {
                    if (this.palTop.Controls[i].Visible == false)
                    {
                        this.palTop.Controls[i].Visible = true;
                        if (this.palTop.Controls[i + 1].Text == "..")
                        {
                            this.palTop.Controls[i + 1].Text = this.palTop.Controls[i + 1].Tag.ToString().Split('|')[3];
                        }
                    }
                }
            }
            this.iItemTypeLevel = iLevel;
        }

        /// <summary>
        /// Shows one page of categories at fintLevel = iLevel whose fchrItemType starts with
        /// strItemType, starting at row iPrevCount, then shows the first product page for the same
        /// prefix.
        /// </summary>
        private void LoadItemType(string strItemType, int iLevel, int iPrevCount)
        {
            // The search box is cleared first so the LoadItem call at the end lists products
            // without the previous search filter.
            this.txtBoxQuick.Text = string.Empty;

            StringBuilder strFilter = new StringBuilder();
            // Example: strItemType "01" at level 2 gives "fintLevel=2 AND fchrItemType LIKE
            // '01%'"; an empty type drops the LIKE part and matches every category of that level.
            strFilter.AppendFormat("fintLevel={0}", iLevel);
            if (!string.IsNullOrEmpty(strItemType))
            {
                strFilter.AppendFormat(" AND fchrItemType LIKE '{0}%'", strItemType);
            }
            //满足条件的数据行
            DataRow[] rows = dtSource.Tables[0].Select(strFilter.ToString());
            ArrayList list = new ArrayList();

            // When no category matches, palItemType keeps its previous buttons and only the
            // product list is reloaded.
            if (rows.Length > 0)
            {
                this.blItemTypeLeft = false;
                this.blItemTypeRight = false;
                int iPageCount = this.iItemTypePageCount;
                this.palItemType.Controls.Clear();

                // A page gives one slot to a back arrow when it does not start at row 0, and one
                // more to a forward arrow when the remaining rows exceed the slots left. Example:
                // 12 slots, 30 rows, offset 0 leaves 11 categories and a forward arrow to offset
                // 11.
                if (iPrevCount > 0)
                {
                    this.blItemTypeLeft = true;
                    iPageCount = iPageCount - 1;
                }

                if (rows.Length - iPrevCount > iPageCount)
                {
                    this.blItemTypeRight = true;
                    iPageCount = iPageCount - 1;
                }

                if (this.blItemTypeLeft)
                {
                    KeyboardButton btn = new KeyboardButton();
                    btn.DefaultStartColor = System.Drawing.Color.White;
                    btn.DefaultEndColor = System.Drawing.Color.DimGray;

                    btn.Margin = new Padding(this.ItemTypeMargin);
                    btn.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btn.Font = this.itemTypeStyle.ButtonFont;
                    btn.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.arrayItemLeft;
                    // Arrow Tags keep the current type and level, so a click rebuilds the crumb at
                    // this level and reloads categories from the stored offset.
                    btn.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount - iPageCount, btn.Text);
                    btn.Click += new System.EventHandler(this.btnItemType_Click);
                    list.Add(btn);
                }

                for (int i = iPrevCount; i < rows.Length && (i < iPrevCount + iPageCount); i++)
                {
                    DataRow row = rows[i];

                    KeyboardButton btn = new KeyboardButton();
                    btn.DefaultStartColor = this.itemTypeStyle.DefaultStartColor;
                    btn.DefaultEndColor = this.itemTypeStyle.DefaultEndColor;

                    btn.Font = this.itemTypeStyle.ButtonFont;
                    btn.Margin = new Padding(this.ItemTypeMargin);
                    btn.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btn.Text = row["fchrItemTypeName"].ToString();

                    // Category Tags carry level iLevel + 1 and offset 0, so clicking one drills
                    // down a level and adds a crumb.
                    btn.Tag = string.Format("{0}|{1}|{2}|{3}", row["fchrItemType"], iLevel + 1, 0, btn.Text);
                    btn.Click += new System.EventHandler(this.btnItemType_Click);
                    list.Add(btn);
                }

                if (this.blItemTypeRight)
                {
                    KeyboardButton btn = new KeyboardButton();
                    btn.DefaultStartColor = System.Drawing.Color.White;
                    btn.DefaultEndColor = System.Drawing.Color.DimGray;

                    btn.Margin = new Padding(this.ItemTypeMargin);
                    btn.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btn.Font = this.itemTypeStyle.ButtonFont;
                    btn.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.arrayItemRight;
                    btn.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount + iPageCount, btn.Text);
                    btn.Click += new System.EventHandler(this.btnItemType_Click);
                    list.Add(btn);
                }
            }
            // ToArray(typeof(Button)) requires every entry to be a Button; the result is then cast
            // to Control[] for AddRange.
            this.palItemType.Controls.AddRange((Control[])list.ToArray(typeof(Button)));
            this.LoadItem(strItemType, 0);
        }

        /// <summary>
        /// Shows one page of products whose fchrItemType starts with strItemType, which includes
        /// those in deeper subcategories. When the search box is not empty, products are further
        /// narrowed by a fchrPYCode prefix.
        /// </summary>
        private void LoadItem(string strItemType, int iPrevCount)
        {
            // Negative offsets are clamped to 0.
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            StringBuilder strFilter = new StringBuilder();

            // "1=1" gives a valid base so each optional condition can be appended with " AND ".
            strFilter.Append("1=1");

            if (!string.IsNullOrEmpty(strItemType))
            {
                strFilter.AppendFormat(" AND fchrItemType LIKE '{0}%'", strItemType);
            }

            if (!string.IsNullOrEmpty(this.txtBoxQuick.Text))
            {
                strFilter.AppendFormat(" AND (fchrPYCode LIKE '{0}%')", this.txtBoxQuick.Text);
            }
            //满足条件的数据行
            DataRow[] rows = dtSource.Tables[1].Select(strFilter.ToString());

            //没有满足条件的数据
            if (rows.Length <= 0)
            {
                return;
            }

            ArrayList list = new ArrayList();
            this.blItemLeft = false;
            this.blItemRight = false;
            int iPageCount = this.iItemPageCount;

            // Slot accounting is the same as in LoadItemType. Example with 20 slots and 50 rows:
            // page 1 shows 19 products with forward offset 19; page 2 loses one slot to each
            // arrow, shows 18 products, and has forward offset 37.
            if (iPrevCount > 0)
            {
                this.blItemLeft = true;
                iPageCount = iPageCount - 1;
            }

            //超过一页
            if (rows.Length - iPrevCount > iPageCount)
            {
                this.blItemRight = true;
                iPageCount = iPageCount - 1;
            }


            if (this.blItemLeft)
            {
                KeyboardButton btn = new KeyboardButton();
                btn.DefaultStartColor = System.Drawing.Color.White;
                btn.DefaultEndColor = System.Drawing.Color.DimGray;
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                btn.Font = this.itemStyle.ButtonFont;
                btn.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.arrayItemLeft;
                // The back offset is the current offset minus the products shown. In the example,
                // page 2 gives 19 - 18 = 1, which is turned into 0 so that going back returns to
                // the first page.
                int iTempPage = iPrevCount - iPageCount;
                if (iTempPage == 1)
                {
                    iTempPage--;
                }
                btn.Tag = string.Format("{0}|{1}", strItemType, iTempPage);
                btn.Click += new System.EventHandler(this.btnItemPage_Click);
                list.Add(btn);
            }


            int iItemCount = 0;
            for (int i = iPrevCount; i < rows.Length && (i < iPrevCount + iPageCount); i++)
            {
                iItemCount += 1;
                DataRow row = rows[i];
                KeyboardButton btn = new KeyboardButton();
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                btn.Font = this.itemStyle.ButtonFont;
                btn.DefaultStartColor = this.itemStyle.DefaultStartColor;
                btn.DefaultEndColor = this.itemStyle.DefaultEndColor;
                btn.Text = row["fchrItemName"].ToString();
                // Product buttons hold only fchrItemID, with no "|", which is how the loop below
                // tells them apart from arrow buttons.
                btn.Tag = row["fchrItemID"].ToString();

                btn.Click += new System.EventHandler(this.btnItem_Click);
                list.Add(btn);
            }

            if (this.blItemRight)
            {
                KeyboardButton btn = new KeyboardButton();
                btn.DefaultStartColor = System.Drawing.Color.White;
                btn.DefaultEndColor = System.Drawing.Color.DimGray;
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                btn.Font = this.itemStyle.ButtonFont;
                btn.Image = global::UFIDA.Retail.RetailReceipt.Properties.Resources.arrayItemRight;
                btn.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iPageCount);
                btn.Click += new System.EventHandler(this.btnItemPage_Click);
                list.Add(btn);
            }


            string str1temID = "";
            // Existing palItem buttons are updated in place rather than recreated; only positions
            // beyond the current control count get the newly built button added.
            for (int i = 0; i < list.Count; i++)
            {
                KeyboardButton btn = new KeyboardButton();
                KeyboardButton item1 = list[i] as KeyboardButton;
                string str1temID_Tmp = item1.Tag.ToString();
                if (str1temID_Tmp.IndexOf('|') == -1)
                {//处理方法
                    DataRow[] rows_Item;
                    // Each product is coloured by its category code through
                    // ButtonItemStyle.GetNewColor2. If the ID lookup does not return exactly one
                    // row, the code of the previous product in the loop is used.
                    if (!string.IsNullOrEmpty(str1temID_Tmp))
                    {
                        rows_Item = dtSource.Tables[1].Select(" fchrItemID='" + str1temID_Tmp + "'");
                        if (rows_Item != null && rows_Item.Length == 1)
                        {
                            str1temID = rows_Item[0]["fchrItemType"].ToString();
                        }
                    }
                    Color c = ButtonItemStyle.GetNewColor2(str1temID);
                    item1.DefaultStartColor = c;
                    item1.DefaultEndColor = c;
                }
                if (i > this.palItem.Controls.Count - 1)
                {
                    this.palItem.Controls.Add(item1);
                }
                else
                {
                    btn = this.palItem.Controls[i] as KeyboardButton;
                    btn.Visible = true;
                    btn.Text = item1.Text;
                    btn.DefaultStartColor = item1.DefaultStartColor;
                    btn.DefaultEndColor = item1.DefaultEndColor;
                    btn.Image = item1.Image;
                    btn.Tag = item1.Tag;

                    // Position 0 is the one that has its Click handler swapped: it goes to paging
                    // when the new content carries an image (an arrow) and to product selection
                    // otherwise. Removing with a new delegate works because delegates compare by
                    // target and method.
                    if (i == 0)
                    {
                        btn.Click -= new System.EventHandler(this.btnItemPage_Click);
                        btn.Click -= new System.EventHandler(this.btnItem_Click);
                        if (btn.Image != null)
                        {
                            btn.Click += new System.EventHandler(this.btnItemPage_Click);
                        }
                        else
                        {
                            btn.Click += new System.EventHandler(this.btnItem_Click);
                        }
                    }
                }

            }

            // Buttons left over from a longer earlier page are hidden, not removed, so they can be
            // reused later.
            for (int i = this.palItem.Controls.Count - 1; i > list.Count - 1; i--)
            {
                this.palItem.Controls[i].Visible = false;
            }
            // Stores the current prefix so that txtBoxQuick_TextChanged can reload the same
            // category.
            this.palItem.Tag = strItemType;
        }

        /// <summary>
        /// Alternative product loader that clears palItem and recreates plain Buttons with
        /// "&lt;&lt;" and "&gt;&gt;" arrows, sized by ItemWidth and ItemHeight rather than the
        /// style. Unlike LoadItem, it empties the panel when nothing matches.
        /// </summary>
        private void TempLoadItem(string strItemType, int iPrevCount)
        {
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            StringBuilder strFilter = new StringBuilder();

            strFilter.Append("1=1");

            if (!string.IsNullOrEmpty(strItemType))
            {
                strFilter.AppendFormat(" AND fchrItemType LIKE '{0}%'", strItemType);
            }

            if (!string.IsNullOrEmpty(this.txtBoxQuick.Text))
            {
                strFilter.AppendFormat(" AND (fchrPYCode LIKE '{0}%')", this.txtBoxQuick.Text);
            }
            //满足条件的数据行
            DataRow[] rows = dtSource.Tables[1].Select(strFilter.ToString());

            //没有满足条件的数据
            if (rows.Length <= 0)
            {
                this.palItem.Controls.Clear();
                return;
            }

            ArrayList list = new ArrayList();
            this.blItemLeft = false;
            this.blItemRight = false;
            int iPageCount = this.iItemPageCount;
            this.palItem.Controls.Clear();

            if (iPrevCount > 0)
            {
                this.blItemLeft = true;
                iPageCount = iPageCount - 1;
            }

            if (rows.Length - iPrevCount > iPageCount)
            {
                this.blItemRight = true;
                iPageCount = iPageCount - 1;
            }


            if (this.blItemLeft)
            {
                Button btn = new Button();
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.ItemWidth, this.ItemHeight);
                btn.Text = "<<";
                btn.Tag = string.Format("{0}|{1}", strItemType, iPrevCount - iPageCount);
                btn.Click += new System.EventHandler(this.btnItemPage_Click);
                list.Add(btn);
            }


            for (int i = iPrevCount; i < rows.Length && (i < iPrevCount + iPageCount); i++)
            {
                DataRow row = rows[i];
                Button btn = new Button();
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.ItemWidth, this.ItemHeight);
                btn.Text = row["fchrItemName"].ToString();
                btn.Tag = row["fchrItemID"].ToString();
                btn.Click += new System.EventHandler(this.btnItem_Click);
                list.Add(btn);
            }

            if (this.blItemRight)
            {
                Button btn = new Button();
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.ItemWidth, this.ItemHeight);
                btn.Text = ">>";
                btn.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iPageCount);
                btn.Click += new System.EventHandler(this.btnItemPage_Click);
                list.Add(btn);
            }

            this.palItem.Controls.AddRange((Control[])list.ToArray(typeof(Button)));
            this.palItem.Tag = strItemType;
        }

        #region 事件方法

        /// <summary>
        /// Tag fields are type, level, offset and caption. After "..", the category and offset are
        /// taken from the second-to-last crumb of the rebuilt breadcrumb.
        /// </summary>
        private void btnItemType_Click(object sender, EventArgs e)
        {
            string strItemType = ((Button)sender).Tag.ToString();
            string[] strArrays = strItemType.Split('|');
            this.LoadItemTypeLevel(strArrays[0], strArrays[3], int.Parse(strArrays[1]));
            if (((Button)sender).Text == "..")
            {
                strItemType = this.palTop.Controls[this.palTop.Controls.Count - 2].Tag.ToString();
                strArrays = strItemType.Split('|');
            }
            this.LoadItemType(strArrays[0], int.Parse(strArrays[1]), int.Parse(strArrays[2]));
        }

        /// <summary>
        /// Paging Tags hold "type|offset".
        /// </summary>
        private void btnItemPage_Click(object sender, EventArgs e)
        {
            string strItemType = ((Button)sender).Tag.ToString();
            string[] strArrays = strItemType.Split('|');
            this.LoadItem(strArrays[0], int.Parse(strArrays[1]));
        }

        /// <summary>
        /// The shown handler is called directly with null arguments, so it must not read sender or
        /// e.
        /// </summary>
        private void ItemPicker_Load(object sender, EventArgs e)
        {
            this.DoubleBuffered = true;
            this.FrmItemPickerNew_Shown(null, null);
        }

        /// <summary>
        /// 设置类型商品数据源
        /// </summary>
        public DataSet DSTypeItem
        {
            set
            {
                this.dtSource = value;
            }
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Runs only when formRetail is null or approves the addition. It builds the column list
        /// for refer name "ItemForSale", reads that product's row and sends it as XML through
        /// FillControl.
        /// </summary>
        private void btnItem_Click(object sender, EventArgs e)
        {
            if (formRetail != null && !formRetail.CheckBeforeAddItem())
            {
                return;
            }

            Button btn = ((Button)sender) as Button;
            string iValue = btn.Tag.ToString();
            gerenalEventAgrs ge = new gerenalEventAgrs(this.Name, this.GetType().ToString(), "FillControl", e);
            string strTemp = string.Empty;

            string strSql = string.Format("SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK) WHERE fchrReferName='{0}'", "ItemForSale");
            using (SqlConnection connItem = new SqlConnection(strConn))
            {
                DataSet dsInfo = SqlAccess.ExecuteDataset(connItem, CommandType.Text, strSql);

                StringBuilder strValue = new StringBuilder();
                // Each ReferSets row adds "field AS description", with commas from the second pair
                // on. Example: rows (a, X) and (b, Y) give "a AS X,b AS Y".
                foreach (DataRow row in dsInfo.Tables[1].Rows)
                {
                    strValue.AppendFormat(@"{0}{1} AS {2}", strTemp, row["fchrFieldName"], row["fchrDescription"]);
                    if (strTemp == string.Empty)
                        strTemp = ",";
                }

                // The table name comes from the first ReferSet row, so at least one such row must
                // exist; the item ID is passed as a parameter.
                strSql = string.Format(@"SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemID=@ItemID", strValue, dsInfo.Tables[0].Rows[0]["fchrTableName"]);
                DataSet ds = new DataSet("Root");
                using (SqlCommand cmdItem = new SqlCommand(strSql, connItem))
                {
                    cmdItem.Parameters.AddWithValue("@ItemID", iValue);
                    using (SqlDataAdapter adapter = new SqlDataAdapter(cmdItem))
                    {
                        adapter.Fill(ds, "Root");
                    }
                }
                string Cur = ds.GetXml();
                // The DataSet and table are both named Root, so GetXml returns "<Root>…</Root>"
                // wrapped around per-row Root elements. Cutting 6 characters ("<Root>") from the
                // front and 13 in total (adding "</Root>") leaves only the row elements.
                ge.Xml = Cur.Substring(6, Cur.Length - 13).Trim();
                ds.Clear();
                ds.Dispose();
                dsInfo.Clear();
                dsInfo.Dispose();
                if (fillControlHandler != null)
                {
                    fillControlHandler(sender, ge);
                }
            }
        }

        /// <summary>
        /// Removes "*", "'" and "?". Assigning Text raises TextChanged again only if the value
        /// changed, so the second pass finds nothing to strip and stops.
        /// </summary>
        private void txtBoxQuick_TextChanged(object sender, EventArgs e)
        {
            this.txtBoxQuick.Text = this.txtBoxQuick.Text.Replace("*", "").Replace("'", "").Replace("?", "");

            // palItem.Tag is null until a product page has been loaded, so nothing reloads before
            // that.
            if (this.palItem.Tag != null)
            {
                string strItemType = this.palItem.Tag.ToString();
                this.LoadItem(strItemType, 0);
            }
        }

        /// <summary>
        /// Focusing the box raises its Enter event, which opens the on-screen keyboard in touch
        /// mode.
        /// </summary>
        private void btnQuick_Click(object sender, EventArgs e)
        {
            this.txtBoxQuick.Visible = true;
            this.txtBoxQuick.Focus();
            this.txtBoxQuick.SelectAll();
        }

        private void btnClear_Click(object sender, EventArgs e)
        {
            // Clearing the text triggers TextChanged, which reloads the unfiltered first product
            // page.
            this.txtBoxQuick.Text = string.Empty;
            this.txtBoxQuick.Visible = false;
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point point = this.palQuick.PointToScreen(new Point(this.txtBoxQuick.Location.X, this.txtBoxQuick.Location.Y));
                KeyboardControl.SetPosition(KeyBoardPosition.Right);
            }
        }
        #endregion

        /// <summary>
        /// Gives the breadcrumb height to the category panel and collapses palTop; HiddenKeyBoard
        /// restores both heights.
        /// </summary>
        private void ShowKeyBoard()
        {
            this.palItemType.Height = this.ItemLevelPalHeight + this.ItemTypePalHeight;
            this.palTop.Height = 0;
        }

        private void HiddenKeyBoard()
        {
            this.palTop.Height = this.ItemLevelPalHeight;
            this.palItemType.Height = this.ItemTypePalHeight;
        }

        /// <summary>
        /// Marks the key as handled when its character is in the excluded list, so it never reaches
        /// the box.
        /// </summary>
        private void txtBoxQuick_KeyPress(object sender, KeyPressEventArgs e)
        {
            string strExcludeChar = @"*'?%@!#$&()^|][:;<>,";
            if (strExcludeChar.Contains(e.KeyChar.ToString()))
            {
                e.Handled = true;
            }
        }


        #region 控件最加载方法

        /// <summary>
        /// InitControlHeight has to run first because the per-page counts below depend on the panel
        /// heights it sets. Example: an 810-pixel-wide palItemType with 88-pixel buttons and margin
        /// 1 fits 810 / 89 = 9 categories per line.
        /// </summary>
        private void FrmItemPickerNew_Shown(object sender, EventArgs e)
        {
            InitControlHeight();
            this.iItemTypeLineCount = this.palItemType.Width / (this.itemTypeStyle.ButtonWidth + this.ItemTypeMargin);
            this.iItemTypeRowCount = this.palItemType.Height / (this.itemTypeStyle.ButtonHeight + this.ItemTypeMargin);
            this.iItemLineCount = this.palItem.Width / (this.itemStyle.ButtonWidth + this.ItemMargin);
            this.iItemRowCount = this.palItem.Height / (this.itemStyle.ButtonHeight + this.ItemMargin);
            this.iItemTypePageCount = this.iItemTypeLineCount * this.iItemTypeRowCount;
            this.iItemPageCount = this.iItemLineCount * this.iItemRowCount;

            this.picAnimation = new PictureBox();
            picAnimation.Size = new Size(190, 14);
            picAnimation.Image = UFIDA.Retail.RetailReceipt.Properties.Resources.Loader0;
            this.picAnimation.BorderStyle = BorderStyle.None;
            // The picture is centred, and Refresh plus DoEvents paint it before the worker starts.
            this.picAnimation.Location = new Point((this.Width - this.picAnimation.Width) / 2, (this.Height - this.picAnimation.Height) / 2);
            this.Controls.Add(this.picAnimation);
            this.picAnimation.BringToFront();
            this.Refresh();
            Application.DoEvents();

            backgroundWorker1.RunWorkerAsync();
        }

        /// <summary>
        /// Sizes the search row and a one-row category panel from the styles, then moves the outer
        /// splitter so that palItem keeps about three product rows.
        /// </summary>
        public void InitControlHeight()
        {
            this.splitContainer1.Height = this.itemLevelStyle.ButtonHeight + this.ItemMargin * 4;
            this.txtBoxQuick.Height = this.itemLevelStyle.ButtonHeight - this.ItemMargin * 2;
            this.txtBoxQuick.Location = new Point(this.txtBoxQuick.Location.X, 2);

            this.btnQuick.Font = this.itemStyle.ButtonFont;
            this.btnQuick.Height = this.itemLevelStyle.ButtonHeight - this.ItemMargin * 2;
            this.btnQuick.Location = new Point(this.btnQuick.Location.X, 2);

            this.btnClear.Font = this.itemStyle.ButtonFont;
            this.btnClear.Height = this.itemLevelStyle.ButtonHeight - this.ItemMargin * 2;
            this.btnClear.Location = new Point(this.btnClear.Location.X, 2);

            this.palItemType.Height = this.itemTypeStyle.ButtonHeight + this.ItemMargin * 4;
            // The control must sit exactly five parent levels below a SplitContainer; otherwise
            // the "as" cast gives null and the next line throws. Example: a palItem height of 427,
            // button height 48, margin 1 and splitter width 4 move the splitter by 427 - 147 - 8 =
            // 272.
            SplitContainer sc = this.Parent.Parent.Parent.Parent.Parent as SplitContainer;
            sc.SplitterDistance += this.palItem.Height - 3 * (this.itemStyle.ButtonHeight + this.ItemMargin) - (((SplitContainer)this.Parent.Parent.Parent.Parent.Parent)).SplitterWidth * 2;
        }

        #endregion

        private void FrmItemPickerNew_Activated(object sender, EventArgs e)
        {
            this.InitControlHeight();
        }

        private void FrmItemPickerNew_VisibleChanged(object sender, EventArgs e)
        {
            // Heights are reapplied each time the control becomes visible, since parent sizes may
            // have changed.
            if (this.Visible)
            {
                this.InitControlHeight();
            }
        }
        /// <summary>
        /// Does no real work; it only reports two progress steps so that the actual loading runs in
        /// the ProgressChanged handler.
        /// </summary>
        private void backgroundWorker1_DoWork(object sender, DoWorkEventArgs e)
        {
            this.backgroundWorker1.ReportProgress(1);
            this.backgroundWorker1.ReportProgress(2);
        }

        /// <summary>
        /// Removes the loading picture once the worker has finished.
        /// </summary>
        private void backgroundWorker1_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (this.picAnimation != null)
            {
                Control[] ucC = new Control[1];
                ucC[0] = this.picAnimation;
                Controls.Remove(ucC[0]);
                Refresh();

            }
        }

        private void backgroundWorker1_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Step 1 is ignored. Step 2 loads the root crumb and the level-1 categories, using an
            // empty prefix and offset 0.
            if (e.ProgressPercentage == 1)
            {
                return;
            }
            else if (e.ProgressPercentage == 2)
            {
                Application.DoEvents();
                this.LoadItemTypeLevel("", "", 1);
                this.LoadItemType(string.Empty, 1, 0);
            }
        }


        private void txtBoxQuick_Enter(object sender, EventArgs e)
        {
            // In touch-panel mode, opens the on-screen keyboard in Chinese input mode at a fixed
            // offset from the box's screen position.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point po = this.palQuick.PointToScreen(new Point(this.txtBoxQuick.Location.X, this.txtBoxQuick.Location.Y));
                KeyboardControl.OpenKeyboard(po.X - 254, po.Y - 165, true, InputMode.Chinese, SysPara.GetBoolean("IspopVirtkeyboard"));
            }
        }

        /// <summary>
        /// Replaces the designer captions with the localized resource strings.
        /// </summary>
        private void ApplyUIText()
        {
            this.btnQuick.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UCItemPicker_btnQuick_Text;
            this.btnClear.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UCItemPicker_btnClear_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_UCItemPicker_Text;
        }

        #region 组件设计器生成的代码

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel palMain;
        private System.Windows.Forms.FlowLayoutPanel palItem;
        private System.Windows.Forms.FlowLayoutPanel palItemType;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.FlowLayoutPanel palTop;
        private System.Windows.Forms.Panel palQuick;
        private KeyboardButton btnQuick;
        private KeyboardButton btnClear;
        private System.Windows.Forms.Label labLine1;
        private System.Windows.Forms.TextBox txtBoxQuick;
        private System.ComponentModel.BackgroundWorker backgroundWorker1;

        /// <summary>
        /// Disposes the designer component container before the base control is disposed.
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
            this.panel1 = new System.Windows.Forms.Panel();
            this.palMain = new System.Windows.Forms.Panel();
            this.palItem = new System.Windows.Forms.FlowLayoutPanel();
            this.palItemType = new System.Windows.Forms.FlowLayoutPanel();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.palTop = new System.Windows.Forms.FlowLayoutPanel();
            this.palQuick = new System.Windows.Forms.Panel();
            this.btnQuick = new KeyboardButton();
            this.btnClear = new KeyboardButton();
            this.labLine1 = new System.Windows.Forms.Label();
            this.txtBoxQuick = new System.Windows.Forms.TextBox();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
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
            this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(812, 533);
            this.panel1.TabIndex = 0;
            // 
            // palMain
            // 
            this.palMain.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palMain.Controls.Add(this.palItem);
            this.palMain.Controls.Add(this.palItemType);
            this.palMain.Controls.Add(this.splitContainer1);
            this.palMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palMain.Location = new System.Drawing.Point(0, 0);
            this.palMain.Name = "palMain";
            this.palMain.Size = new System.Drawing.Size(812, 533);
            this.palMain.TabIndex = 3;
            // 
            // palItem
            // 
            this.palItem.AutoScroll = true;
            this.palItem.BackColor = System.Drawing.Color.WhiteSmoke;
            this.palItem.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palItem.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palItem.Location = new System.Drawing.Point(0, 104);
            this.palItem.MinimumSize = new System.Drawing.Size(2, 27);
            this.palItem.Name = "palItem";
            this.palItem.Size = new System.Drawing.Size(810, 427);
            this.palItem.TabIndex = 5;
            // 
            // palItemType
            // 
            this.palItemType.AutoScroll = true;
            this.palItemType.BackColor = System.Drawing.Color.WhiteSmoke;
            this.palItemType.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.palItemType.Dock = System.Windows.Forms.DockStyle.Top;
            this.palItemType.Location = new System.Drawing.Point(0, 52);
            this.palItemType.MinimumSize = new System.Drawing.Size(2, 27);
            this.palItemType.Name = "palItemType";
            this.palItemType.Size = new System.Drawing.Size(810, 52);
            this.palItemType.TabIndex = 4;
            // 
            // splitContainer1
            // 
            this.splitContainer1.BackColor = System.Drawing.Color.Gainsboro;
            this.splitContainer1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Top;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Panel1.Controls.Add(this.palTop);
            this.splitContainer1.Panel2.Controls.Add(this.palQuick);
            this.splitContainer1.Size = new System.Drawing.Size(810, 52);
            this.splitContainer1.SplitterDistance = 351;
            this.splitContainer1.TabIndex = 3;
            // 
            // palTop
            // 
            this.palTop.BackColor = System.Drawing.Color.Gainsboro;
            this.palTop.Dock = System.Windows.Forms.DockStyle.Fill;
            this.palTop.Location = new System.Drawing.Point(0, 0);
            this.palTop.Name = "palTop";
            this.palTop.Size = new System.Drawing.Size(349, 50);
            this.palTop.TabIndex = 3;
            // 
            // palQuick
            // 
            this.palQuick.Controls.Add(this.btnQuick);
            this.palQuick.Controls.Add(this.btnClear);
            this.palQuick.Controls.Add(this.labLine1);
            this.palQuick.Controls.Add(this.txtBoxQuick);
            this.palQuick.Dock = System.Windows.Forms.DockStyle.Right;
            this.palQuick.Location = new System.Drawing.Point(-33, 0);
            this.palQuick.Name = "palQuick";
            this.palQuick.Size = new System.Drawing.Size(486, 50);
            this.palQuick.TabIndex = 2;
            // 
            // btnQuick
            // 
            this.btnQuick.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.btnQuick.AntiAlias = true;
            this.btnQuick.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.btnQuick;
            this.btnQuick.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.btnQuick.Checked = false;
            this.btnQuick.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnQuick.DefaultEndColor = System.Drawing.Color.Transparent;
            this.btnQuick.DefaultStartColor = System.Drawing.Color.Transparent;
            this.btnQuick.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.btnQuick.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnQuick.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.btnQuick.Location = new System.Drawing.Point(296, 12);
            this.btnQuick.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnQuick.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnQuick.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnQuick.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnQuick.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnQuick.Name = "btnQuick";
            this.btnQuick.ShowFocusRectangle = true;
            this.btnQuick.Size = new System.Drawing.Size(88, 32);
            this.btnQuick.TabIndex = 0;
            this.btnQuick.Text = "定位查找";
            this.btnQuick.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnQuick.UseVisualStyleBackColor = true;
            this.btnQuick.VKCode = ((short)(0));
            this.btnQuick.Click += new System.EventHandler(this.btnQuick_Click);
            // 
            // btnClear
            // 
            this.btnClear.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClear.AntiAlias = true;
            this.btnClear.Checked = false;
            this.btnClear.DefaultBorderColor = System.Drawing.Color.FromArgb(59, 97, 156);
            this.btnClear.DefaultEndColor = System.Drawing.Color.Navy;
            this.btnClear.DefaultStartColor = System.Drawing.Color.Navy;
            this.btnClear.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnClear.ForeColor = System.Drawing.SystemColors.ActiveCaptionText;
            this.btnClear.Location = new System.Drawing.Point(390, 12);
            this.btnClear.MouseDownEndColor = System.Drawing.Color.FromArgb(255, 199, 131);
            this.btnClear.MouseDownStartColor = System.Drawing.Color.FromArgb(254, 151, 84);
            this.btnClear.MouseEnterBorderColor = System.Drawing.Color.FromArgb(0, 0, 128);
            this.btnClear.MouseEnterEndColor = System.Drawing.Color.FromArgb(255, 213, 152);
            this.btnClear.MouseEnterStartColor = System.Drawing.Color.FromArgb(255, 240, 197);
            this.btnClear.Name = "btnClear";
            this.btnClear.ShowFocusRectangle = true;
            this.btnClear.Size = new System.Drawing.Size(88, 32);
            this.btnClear.TabIndex = 0;
            this.btnClear.Text = "清除";
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.VKCode = ((short)(0));
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // labLine1
            // 
            this.labLine1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.labLine1.Location = new System.Drawing.Point(0, 0);
            this.labLine1.Name = "labLine1";
            this.labLine1.Size = new System.Drawing.Size(460, 2);
            this.labLine1.TabIndex = 19;
            // 
            // txtBoxQuick
            // 
            this.txtBoxQuick.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.txtBoxQuick.Font = new System.Drawing.Font("宋体", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.txtBoxQuick.Location = new System.Drawing.Point(55, 12);
            this.txtBoxQuick.Name = "txtBoxQuick";
            this.txtBoxQuick.Size = new System.Drawing.Size(235, 29);
            this.txtBoxQuick.TabIndex = 20;
            this.txtBoxQuick.Visible = false;
            this.txtBoxQuick.TextChanged += new System.EventHandler(this.txtBoxQuick_TextChanged);
            this.txtBoxQuick.Enter += new System.EventHandler(this.txtBoxQuick_Enter);
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.WorkerReportsProgress = true;
            this.backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker1_DoWork);
            this.backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker1_RunWorkerCompleted);
            this.backgroundWorker1.ProgressChanged += new System.ComponentModel.ProgressChangedEventHandler(this.backgroundWorker1_ProgressChanged);
            // 
            // UCItemPicker
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(812, 533);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.Name = "FrmItemPickerNew";
            this.Text = "商品选择器";
            this.Load += new System.EventHandler(this.ItemPicker_Load);
            this.VisibleChanged += new System.EventHandler(this.FrmItemPickerNew_VisibleChanged);
            this.panel1.ResumeLayout(false);
            this.palMain.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.palQuick.ResumeLayout(false);
            this.palQuick.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion
    }
}
