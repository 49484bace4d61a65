/*
 * Shows a borderless, top-most product picker where the user drills down through product
 * categories and pages through the products of the chosen category as touch buttons. The caller
 * supplies a DataSet through DSTypeItem (table 0 holds categories with a level and a code, table 1
 * holds products) and a connection string. On Shown the form loads button styles from an XML
 * template, works out how many buttons fit on a page, and builds the breadcrumb bar (palTop), the
 * category strip (palItemType) and the product grid (palItem). Button Tags carry each click's
 * state: category and breadcrumb buttons hold code|level|offset|caption, product paging buttons
 * hold code|offset, and product buttons hold the product ID. Picking a product raises
 * SelectOpenning, which may cancel, then reads the product's fields from the database and raises
 * FillControl with them as XML.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Data;
using UFIDA.Retail.Utility;
using System.Data.SqlClient;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.RetailReceipt.Styles;
using System.Xml;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.TouchKeys;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 新版商品选择器(全屏弹出)
    /// </summary>
    public partial class FrmItemPickerNew : Form
    {
        #region 全局变量
        /// <summary>
        /// 商品自定义范围sql(此处可能会有SQL注入的风险，使用时注意)
        /// </summary>
        public string CustomItemRange
        {
            get { return this.strCustomItemRange; }
            set
            {
                // Only a changed value triggers a reload, so assigning the same filter twice does
                // not rebuild anything.
                if (value != this.strCustomItemRange)
                {
                    // Both branches read the DataSet, so DSTypeItem must already be set when this
                    // property is assigned.
                    this.strCustomItemRange = value;
                    // An empty filter restores category browsing: the top strip and category strip
                    // are re-enabled and both are rebuilt from the first level, which also reloads
                    // the product grid.
                    if (string.IsNullOrEmpty(this.strCustomItemRange))
                    {
                        this.splitContainer1.Enabled = true;
                        this.palItemType.Enabled = true;

                        this.LoadItemTypeLevel("", "", 1);
                        this.LoadItemType(string.Empty, 1, 0);
                    }
                    else
                    {
                        // With a filter set, category browsing is disabled and the grid is loaded
                        // with a null category. LoadItem then ignores category and search text and
                        // applies only this expression. When products match, palItem.Tag is left
                        // null, so typing in the search box no longer reloads the grid.
                        this.splitContainer1.Enabled = false;
                        this.palItemType.Enabled = false;
                        this.LoadItem(null, 0);
                    }
                }
            }
        }
        private string strCustomItemRange = "";

        /// <summary>
        /// 是否显示定位查找
        /// </summary>
        public bool isShowLocate = false;
        #endregion

        #region 事件
        /// <summary>
        /// Backing delegate for FillControl; btnItem_Click invokes it only when at least one
        /// handler is attached.
        /// </summary>
        private CustomEventHandler fillControlHandler;
        /// <summary>
        /// 填充控件时执行
        /// </summary>
        public event CustomEventHandler FillControl
        {
            add
            {
                this.fillControlHandler += value;
            }
            remove
            {
                this.fillControlHandler -= value;
            }
        }
        /// <summary>
        /// Backing delegate for SelectOpenning; a handler can set Cancel on the argument to stop
        /// the product lookup before any database access.
        /// </summary>
        private CustomEventHandler selectOpenningHandler;
        /// <summary>
        /// 商品选择器打开前执行
        /// </summary>
        public event CustomEventHandler SelectOpenning
        {
            add
            {
                this.selectOpenningHandler += value;
            }
            remove
            {
                this.selectOpenningHandler -= value;
            }
        }
        #endregion

        #region 变量
        /// <summary>
        /// 正常销售界面
        /// </summary>
        public FormRetail formRetail;

        /// <summary>
        /// 数据库连接字符串
        /// </summary>
        public string strConn;

        /// <summary>
        /// 数据集
        /// </summary>
        private System.Data.DataSet dtSource;
        /// <summary>
        /// 商品组类型数据行数
        /// </summary>
        private int iItemTypeRowCount;
        /// <summary>
        /// 商品行数
        /// </summary>
        private int iItemRowCount = 4;
        /// <summary>
        /// 商品级别
        /// </summary>
        private int iItemTypeLevel = -1;

        /// <summary>
        /// 按钮列表
        /// </summary>
        private ArrayList btnList = new ArrayList();

        //是否需要左翻页
        private bool blItemTypeLeft = false;
        //是否需要右翻页
        private bool blItemTypeRight = false;

        //是否需要左翻页
        private bool blItemLeft = false;
        //是否需要右翻页
        private bool blItemRight = false;

        //每行显示的商品类型数量
        private int iItemTypeLineCount = 0;
        //每行显示的商品数量
        private int iItemLineCount = 0;
        //商品类型一页显示的商品类型数量
        private int iItemTypePageCount = 0;
        //商品一页显示的商品数量
        private int iItemPageCount = 0;
        //销售状态
        private int iSellState = 0;

        //商品级别style
        private ButtonItemLevelStyle itemLevelStyle = new ButtonItemLevelStyle();
        //商品style
        private ButtonItemStyle itemStyle = new ButtonItemStyle();
        //商品组类型style
        private ButtonItemTypeStyle itemTypeStyle = new ButtonItemTypeStyle();

        #region 窗体布局
        /// <summary>
        /// iItemRowCount is also overwritten by LoadStyleFromFile (the Lines attribute) and by the
        /// Shown handler's size calculation, so a value set here may not last past the next Shown.
        /// </summary>
        public int ItemRowCount
        {
            get { return iItemRowCount; }
            set { iItemRowCount = value; }
        }

        private int iSplitterDistance = -1;
        public int SplitterDistance
        {
            get { return iSplitterDistance; }
            set { iSplitterDistance = value; }
        }

        public int SellState
        {
            get { return iSellState; }
            set { iSellState = value; }
        }

        /// <summary>
        /// ItemLevelPalHeight and ItemTypePalHeight are read by ShowKeyBoard and HiddenKeyBoard,
        /// which move the breadcrumb bar's height to the category strip and back.
        /// </summary>
        public int ItemLevelPalHeight
        {
            get { return itemLevelPalHeight; }
            set { itemLevelPalHeight = value; }
        }
        private int itemLevelPalHeight = 32;

        public int ItemTypePalHeight
        {
            get { return itemTypePalHeight; }
            set { itemTypePalHeight = value; }
        }
        private int itemTypePalHeight = 100;

        public int ItemTypeHeight
        {
            get { return itemTypeHeight; }
            set { itemTypeHeight = value; }
        }
        private int itemTypeHeight = 28;

        public int ItemTypeWidth
        {
            get { return itemTypeWidth; }
            set { itemTypeWidth = value; }
        }
        private int itemTypeWidth = 88;

        /// <summary>
        /// ItemWidth, ItemHeight and ItemMargin size the grid's scroll minimum and the plain
        /// buttons built by TempLoadItem; LoadItem sizes its buttons from itemStyle instead.
        /// </summary>
        public int ItemHeight
        {
            get { return itemHeight; }
            set { itemHeight = value; }
        }
        private int itemHeight = 48;

        public int ItemWidth
        {
            get { return itemWidth; }
            set { itemWidth = value; }
        }
        private int itemWidth = 88;
        #endregion

        #region 样式
        /// <summary>
        /// ItemTypeMargin and ItemMargin feed the per-row button counts in the Shown handler, while
        /// the buttons themselves take their margin from the loaded style objects.
        /// </summary>
        public int ItemTypeMargin
        {
            get { return itemTypeMargin; }
            set { itemTypeMargin = value; }
        }
        private int itemTypeMargin = 1;

        public int ItemMargin
        {
            get { return itemMargin; }
            set { itemMargin = value; }
        }
        private int itemMargin = 1;
        #endregion

        /// <summary>
        /// 商品颜色
        /// </summary>
        private Hashtable hashItemColor = new Hashtable();

        /// <summary>
        /// 是否窗体首次加载
        /// </summary>
        private bool isFirst = true;

        /// <summary>
        /// 动态gif
        /// </summary>
        private PictureBox picAnimation;

        #endregion

        #region 构造函数
        /// <summary>
        /// 新版商品选择器构造函数
        /// </summary>
        public FrmItemPickerNew()
        {
            // InitializeComponent must run first; every control touched below is null until it
            // creates them.
            InitializeComponent();

            //设置按键样式
            btnClear.DefaultStartColor = Color.FromArgb(16, 40, 110);
            // Every default, hover and pressed colour of both buttons is set to the same dark
            // blue, so they keep one flat colour in all mouse states instead of the designer's
            // gradients.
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

            // Keeps the grid scrollable down to at least one product button's size when the panel
            // is shrunk.
            this.palItem.AutoScrollMinSize = new Size(this.ItemWidth, this.ItemHeight);

            // GotFocus and LostFocus are hooked here in code; GotFocus opens the on-screen
            // keyboard on touch-panel setups.
            this.txtBoxQuick.LostFocus += new EventHandler(txtBoxQuick_LostFocus);
            this.txtBoxQuick.GotFocus += new EventHandler(txtBoxQuick_GotFocus);
            this.btnQuick.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0292; // 定位查找
            this.btnClear.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0293; //关闭
        }
        #endregion

        #region 方法
        /// <summary>
        /// 获取[palTop]隐藏的控件数量
        /// </summary>
        /// <returns></returns>
        private int GetPalTopHiddenControlsCount()
        {
            // Counts the breadcrumb buttons that LoadItemTypeLevel has hidden behind the '..'
            // marker.
            int totalcount = 0;
            foreach (Control c in this.palTop.Controls)
            {
                if (!c.Visible)
                {
                    totalcount++;
                }
            }
            return totalcount;
        }

        /// <summary>
        /// 加载商品组类型级别
        /// </summary>
        /// <param name="strItemType">当前选中组</param>
        /// <param name="strItemTypeName"></param>
        /// <param name="iLevel"></param>
        private void LoadItemTypeLevel(string strItemType, string strItemTypeName, int iLevel)
        {
            if (string.IsNullOrEmpty(strItemTypeName))
            {
                strItemTypeName = "根级";
            }
            else
            {
                if (strItemTypeName.EndsWith(">>"))
                    strItemTypeName = strItemTypeName.Substring(0, strItemTypeName.Length - 2);
            }
            // Rebuilds btnList so it holds one breadcrumb entry per level up to iLevel, then shows
            // it in palTop. When palTop is longer than iLevel and the entry just before the target
            // level is the '..' marker, only the last entry is dropped instead of truncating to
            // the level.
            if (this.palTop.Controls.Count > iLevel && this.palTop.Controls[iLevel - 1].Text == "..")
            {
                this.btnList.RemoveAt(this.btnList.Count - 1);
            }
            else
            {
                //删除已不需要的层级
                for (int i = btnList.Count - 1; i >= (iLevel - 1); i--)
                {
                    this.btnList.RemoveAt(i);
                }
                //新增

                KeyboardButton btn = new KeyboardButton();
                // Breadcrumb buttons are transparent over a stretched background image. Their
                // caption is a resource text, and the Tag keeps code|level|0|caption so
                // btnItemType_Click can reload that level and this method can restore the caption
                // after '..'.
                btn.DefaultStartColor = Color.Transparent;
                btn.DefaultEndColor = Color.Transparent;
                btn.Size = new Size(this.itemLevelStyle.ButtonWidth, this.itemLevelStyle.ButtonHeight);
                btn.Font =this.itemLevelStyle.ButtonFont;
                btn.Margin = new Padding(this.itemLevelStyle.Margin);
                btn.Text = string.Format("{0}", UFIDA_Retail_RetailReceipt.RES_STR_INFO_0291); //所属类别
                btn.TextAlign = ContentAlignment.MiddleLeft;
                btn.FlatStyle = FlatStyle.Popup;
                btn.BackgroundImage = Properties.Resources.btnItemLevel;
                btn.BackgroundImageLayout = ImageLayout.Stretch;
                btn.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, 0, btn.Text);
                btn.Click += new EventHandler(btnItemType_Click);

                this.btnList.Add(btn);
            }
            // palTop is refilled from btnList on every call, so btnList alone decides the bar's
            // order; index 0 is never hidden by the loops below.
            this.palTop.Controls.Clear();
            this.palTop.Controls.AddRange((Control[])btnList.ToArray(typeof(Control)));

            // count is how many entries exceed one row of category buttons. Example:
            // iItemTypeLineCount 4 and 6 entries give count 2, so entries 1 and 2 are hidden and
            // entry 3 shows '..', while entry 0 stays visible.
            int count = this.btnList.Count - this.iItemTypeLineCount;
            // Undoes the previous collapse first: captions are restored from Tag field 3 and every
            // entry after the first is made visible.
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
            // Until the Shown handler sets iItemTypeLineCount it is 0, so count equals the entry
            // count and the indexing below runs past the last control; that exception, like any
            // other here, is swallowed by the empty catch and the bar stays as far as it was
            // updated.
            try
            {
                if (count > 0)
                {
                    for (int i = 0; i < count; i++)
                    {
                        this.palTop.Controls[i + 1].Visible = false;
                    }
                    this.palTop.Controls[count + 1].Text = "..";
                }
                else
                {
                    for (int i = 1; i < this.palTop.Controls.Count; i++)
                    {
                        if (!this.palTop.Controls[i].Visible)
                        {
                            this.palTop.Controls[i].Visible = true;
                            if (this.palTop.Controls[i + 1].Text == "..")
                            {
                                this.palTop.Controls[i + 1].Text = this.palTop.Controls[i + 1].Tag.ToString().Split('|')[3];
                            }
                        }
                    }
                }
            }
            catch
            {
            }
            this.iItemTypeLevel = iLevel;
        }

        /// <summary>
        /// 加载商品组类型
        /// </summary>
        /// <param name="strItemType"></param>
        /// <param name="iLevel"></param>
        /// <param name="iPrevCount"></param>
        private void LoadItemType(string strItemType, int iLevel, int iPrevCount)
        {
            // Clearing the search box first raises TextChanged when it held text, which reloads
            // the grid for the old category before the new one is loaded at the end.
            this.txtBoxQuick.Text = string.Empty;
            // Selects categories of this level whose code starts with the parent's code, e.g.
            // level 2 under '01' matches '0101' and '0102'; with no parent code, every category of
            // the level matches.
            string strWhere = string.Format("fintLevel={0}", iLevel);
            if (!string.IsNullOrEmpty(strItemType))
            {
                strWhere += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
            }

            // Table 0 must hold fintLevel, fchrItemType and fchrItemTypeName.
            DataRow[] drs = this.dtSource.Tables[0].Select(strWhere);
            ArrayList objList = new ArrayList();
            // With no matching rows the strip is left as it was and only the product grid is
            // reloaded, so opening a category without sub-categories keeps the current category
            // buttons on screen.
            if (drs.Length > 0)
            {
                this.blItemTypeLeft = false;
                this.blItemTypeRight = false;
                // Each arrow takes one slot from the page. Example: a page of 10 and 25 rows at
                // offset 0 gives no back arrow, a next arrow, 9 categories and a next offset of 9;
                // at offset 9 both arrows appear, rows 9 to 16 are shown, next offset is 17 and
                // back offset is 9 - 8 = 1.
                int iPageCount = this.iItemTypePageCount;
                this.palItemType.Controls.Clear();
                if (iPrevCount > 0)
                {
                    this.blItemTypeLeft = true;
                    iPageCount--;
                }
                if (drs.Length - iPrevCount > iPageCount)
                {
                    this.blItemTypeRight = true;
                    iPageCount--;
                }
                if (this.blItemTypeLeft)
                {
                    KeyboardButton goBack = new KeyboardButton();
                    goBack.DefaultStartColor = Color.White;
                    goBack.DefaultEndColor = Color.DimGray;
                    goBack.Margin = new Padding(this.itemTypeStyle.Margin);
                    goBack.Size = new Size(this.itemTypeStyle.ButtonWidth,this.itemTypeStyle.ButtonHeight);
                    goBack.Font = this.itemTypeStyle.ButtonFont;
                    goBack.Image = Properties.Resources.arrayItemLeft;
                    // Arrow Tags keep the current code and level with the new offset. Field 3 is
                    // the arrow's own caption; while that is empty, btnItemType_Click leaves the
                    // breadcrumb unchanged and only pages.
                    goBack.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount - iPageCount, goBack.Text);
                    goBack.Click += new EventHandler(btnItemType_Click);
                    objList.Add(goBack);
                }
                for (int i = iPrevCount; i < drs.Length; i++)
                {
                    if (i >= iPrevCount + iPageCount)
                    {
                        break;
                    }
                    KeyboardButton btn = new KeyboardButton();
                    DataRow dr = drs[i];
                    btn.DefaultStartColor = this.itemTypeStyle.DefaultStartColor;
                    btn.DefaultEndColor = this.itemTypeStyle.DefaultEndColor;
                    btn.Font = this.itemTypeStyle.ButtonFont;
                    btn.Margin = new Padding(this.itemTypeStyle.Margin);
                    btn.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    btn.Text = dr["fchrItemTypeName"].ToString();
                    // A category button points one level down at offset 0 and carries its name so
                    // a click adds a breadcrumb level.
                    btn.Tag = string.Format("{0}|{1}|{2}|{3}", dr["fchrItemType"], iLevel + 1, 0, btn.Text);
                    btn.Click += new EventHandler(btnItemType_Click);
                    objList.Add(btn);
                }
                if (blItemTypeRight)
                {
                    KeyboardButton goNext = new KeyboardButton();
                    goNext.DefaultStartColor = Color.White;
                    goNext.DefaultEndColor = Color.DimGray;
                    goNext.Margin = new Padding(this.itemTypeStyle.Margin);
                    goNext.Size = new Size(this.itemTypeStyle.ButtonWidth, this.itemTypeStyle.ButtonHeight);
                    goNext.Font = this.itemTypeStyle.ButtonFont;
                    goNext.Image = Properties.Resources.arrayItemRight;
                    goNext.Tag = string.Format("{0}|{1}|{2}|{3}", strItemType, iLevel, iPrevCount + iPageCount, goNext.Text);
                    goNext.Click += new EventHandler(btnItemType_Click);
                    objList.Add(goNext);
                }
            }
            // ToArray(typeof(Button)) relies on KeyboardButton deriving from Button. The product
            // grid is then reset to its first page for this code prefix, or for all products at
            // the first level.
            this.palItemType.Controls.AddRange((Control[])objList.ToArray(typeof(Button)));
            this.LoadItem(strItemType, 0);
        }

        /// <summary>
        /// 加载商品信息
        /// </summary>
        /// <param name="strItemType"></param>
        private void LoadItem(string strItemType, int iPrevCount)
        {
            // A negative offset from a back arrow is clamped to the first page.
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            string strWhere = "1=1";
            // The category prefix and search text apply only when no CustomItemRange is set;
            // otherwise the custom expression alone, wrapped in parentheses after 1=1, selects the
            // products. The search matches the start of the pinyin code, the additional code or
            // the item code.
            if (string.IsNullOrEmpty(this.CustomItemRange))
            {
                if (!string.IsNullOrEmpty(strItemType))
                {
                    strWhere += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
                }
                if (!string.IsNullOrEmpty(txtBoxQuick.Text))
                {
                    strWhere += string.Format(" AND (fchrPYCode LIKE '{0}%' OR fchrAddCode LIKE '{0}%' OR  fchrItemCode LIKE '{0}%')", txtBoxQuick.Text);
                }
            }
            else
            {
                strWhere += string.Format(" AND ({0})", this.CustomItemRange);
            }

            // Table 1 must contain fchrItemID, fchrItemName, fchrItemType and the three code
            // columns used in the filter.
            DataRow[] drs = this.dtSource.Tables[1].Select(strWhere);
            // No match empties the grid and returns before palItem.Tag is updated, so the search
            // box keeps filtering against the previous category.
            if (drs.Length <= 0)
            {
                this.palItem.Controls.Clear();
                return;
            }
            ArrayList objList = new ArrayList();
            this.blItemLeft = false;
            this.blItemRight = false;
            // Same slot arithmetic as LoadItemType: each arrow costs one button from
            // iItemPageCount.
            int iPageCount = this.iItemPageCount;
            if (iPrevCount > 0)
            {
                this.blItemLeft = true;
                iPageCount--;
            }
            if (drs.Length - iPrevCount > iPageCount)
            {
                this.blItemRight = true;
                iPageCount--;
            }
            if (this.blItemLeft)
            {
                KeyboardButton goBack = new KeyboardButton();
                goBack.DefaultStartColor = Color.White;
                goBack.DefaultEndColor = Color.DimGray;
                goBack.Margin = new Padding(this.itemStyle.Margin);
                goBack.Size = new Size(this.itemStyle.ButtonWidth,this.itemStyle.ButtonHeight);
                goBack.Font = this.itemStyle.ButtonFont;
                goBack.Image = Properties.Resources.arrayItemLeft;
                // The back offset is the current offset minus this page's item count. Example with
                // a page of 20: page one shows 19 items and a next arrow at offset 19; page two
                // loses one more slot to the back arrow, giving 18 items and 19 - 18 = 1, which
                // becomes 0 so the first page starts at row 0 again.
                int offset = iPrevCount - iPageCount;
                if (offset == 1)
                {
                    offset--;
                }
                // Paging Tags are code|offset and are handled by btnItemPage_Click.
                goBack.Tag = string.Format("{0}|{1}", strItemType, offset);
                goBack.Click += new EventHandler(btnItemPage_Click);
                objList.Add(goBack);
            }

            int count = 0;
            for (int i = iPrevCount; i < drs.Length; i++)
            {
                if (i >= iPrevCount + iPageCount)
                {
                    break;
                }
                KeyboardButton btn = new KeyboardButton();
                DataRow dr = drs[i];
                btn.Margin = new Padding(this.itemStyle.Margin);
                btn.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                btn.Font = this.itemStyle.ButtonFont;
                count++;
                btn.DefaultStartColor = this.itemStyle.DefaultStartColor;
                btn.DefaultEndColor = this.itemStyle.DefaultEndColor;

                btn.Text = dr["fchrItemName"].ToString();
                // Product buttons hold only the product ID, with no '|', which is how the loop
                // below tells them from arrows.
                btn.Tag = dr["fchrItemID"].ToString();
                btn.Click += new EventHandler(btnItem_Click);
                objList.Add(btn);
            }
            if (blItemRight)
            {
                KeyboardButton goNext = new KeyboardButton();
                goNext.DefaultStartColor = Color.White;
                goNext.DefaultEndColor = Color.DimGray;
                goNext.Margin = new Padding(this.itemStyle.Margin);
                goNext.Size = new Size(this.itemStyle.ButtonWidth,this.itemStyle.ButtonHeight);
                goNext.Font = this.itemStyle.ButtonFont;
                goNext.Image = Properties.Resources.arrayItemRight;
                goNext.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iPageCount);
                goNext.Click += new EventHandler(btnItemPage_Click);
                objList.Add(goNext);
            }

            // fText lives outside the loop, so a product whose ID does not resolve to exactly one
            // row is coloured with the previous product's category.
            string fText = "";
            for (int j = 0; j < objList.Count; j++)
            {
                KeyboardButton btnt = new KeyboardButton();
                KeyboardButton btn = objList[j] as KeyboardButton;
                string tagtemp = btn.Tag.ToString();
                // Each product button gets a colour derived from its category code by
                // ButtonItemStyle.GetNewColor2, replacing the style colours set above.
                if (!tagtemp.Contains("|"))
                {
                    DataRow[] fRows;
                    if (!string.IsNullOrEmpty(tagtemp))
                    {
                        fRows = dtSource.Tables[1].Select(" fchrItemID='" + tagtemp + "'");
                        if (fRows != null && fRows.Length == 1)
                        {
                            fText = fRows[0]["fchrItemType"].ToString();
                        }
                    }

                    Color colorTmp = ButtonItemStyle.GetNewColor2(fText);
                    btn.DefaultStartColor = colorTmp;
                    btn.DefaultEndColor = colorTmp;
                }
                // Grid buttons are reused by position instead of being cleared and recreated; a
                // new one is appended only when this page needs more buttons than the grid already
                // has.
                if (j > this.palItem.Controls.Count - 1)
                {
                    palItem.Controls.Add(btn);
                }
                else
                {
                    // The cast requires every control in palItem to be a KeyboardButton. The new
                    // button's caption, colours, image and Tag are copied onto the reused one,
                    // which is made visible again.
                    btnt = (KeyboardButton)palItem.Controls[j];
                    btnt.Visible = true;
                    btnt.Text = btn.Text;

                    btnt.DefaultStartColor = btn.DefaultStartColor;
                    btnt.DefaultEndColor = btn.DefaultEndColor;
                    btnt.Margin = new Padding(this.itemStyle.Margin);
                    btnt.Size = new Size(this.itemStyle.ButtonWidth, this.itemStyle.ButtonHeight);
                    btnt.Font = this.itemStyle.ButtonFont;
                    btnt.Image = btn.Image;
                    btnt.Tag = btn.Tag;
                    // Removing with a fresh delegate works because delegates compare equal by
                    // target and method; both handlers are removed so a slot that changes role is
                    // never wired twice.
                    btnt.Click -= new EventHandler(btnItemPage_Click);
                    btnt.Click -= new EventHandler(btnItem_Click);
                    // The role is chosen by image: arrows carry an arrow image and become paging
                    // buttons, products have none and become product buttons.
                    if (btnt.Image != null)
                        btnt.Click += new EventHandler(btnItemPage_Click);
                    else
                        btnt.Click += new EventHandler(btnItem_Click);
                }
            }
            // Buttons left over from a longer earlier page are hidden rather than removed, ready
            // for reuse.
            for (int i = palItem.Controls.Count - 1; i > objList.Count - 1; i--)
            {
                palItem.Controls[i].Visible = false;
            }
            // Remembers the category shown so the search box can re-filter within it.
            this.palItem.Tag = strItemType;
        }

        /// <summary>
        /// 加载商品信息（拼音查询）
        /// </summary>
        /// <param name="strItemType"></param>
        private void TempLoadItem(string strItemType, int iPrevCount)
        {
            // Variant of LoadItem that filters only by pinyin code and ignores CustomItemRange. It
            // builds plain Buttons labelled '<<' and '>>', sized by the ItemWidth, ItemHeight and
            // ItemMargin properties, and has no 1-to-0 adjustment of the back offset.
            if (iPrevCount < 0)
            {
                iPrevCount = 0;
            }
            string strWhere = "1=1";
            if (!string.IsNullOrEmpty(strItemType))
            {
                strWhere += string.Format(" AND fchrItemType LIKE '{0}%'", strItemType);
            }
            if (!string.IsNullOrEmpty(txtBoxQuick.Text))
            {
                strWhere += string.Format(" AND (fchrPYCode LIKE '{0}%')", txtBoxQuick.Text);
            }

            DataRow[] drs = this.dtSource.Tables[1].Select(strWhere);
            if (drs.Length <= 0)
            {
                this.palItem.Controls.Clear();
                return;
            }
            ArrayList objList = new ArrayList();
            this.blItemLeft = false;
            this.blItemRight = false;
            int iPageCount = this.iItemPageCount;
            // Unlike LoadItem, the grid is cleared here, so no button is reused.
            this.palItem.Controls.Clear();
            if (iPrevCount > 0)
            {
                this.blItemLeft = true;
                iPageCount--;
            }
            if (drs.Length - iPrevCount > iPageCount)
            {
                this.blItemRight = true;
                iPageCount--;
            }
            if (this.blItemLeft)
            {
                Button goBack = new Button();
                goBack.Margin = new Padding(this.ItemMargin);
                goBack.Size = new Size(this.ItemWidth, this.ItemHeight);
                goBack.Text = "<<";
                goBack.Tag = string.Format("{0}|{1}", strItemType, iPrevCount - iPageCount);
                goBack.Click += new EventHandler(btnItemPage_Click);
                objList.Add(goBack);
            }

            for (int i = iPrevCount; i < drs.Length; i++)
            {
                if (i >= iPrevCount + iPageCount)
                {
                    break;
                }
                Button btn = new Button();
                DataRow dr = drs[i];
                btn.Margin = new Padding(this.ItemMargin);
                btn.Size = new Size(this.ItemWidth, this.ItemHeight);
                btn.Text = dr["fchrItemName"].ToString();
                btn.Tag = dr["fchrItemID"].ToString();
                btn.Click += new EventHandler(btnItem_Click);
                objList.Add(btn);
            }
            if (blItemRight)
            {
                Button goNext = new Button();
                goNext.Margin = new Padding(this.ItemMargin);
                goNext.Size = new Size(this.ItemWidth, this.ItemHeight);
                goNext.Text = ">>";
                goNext.Tag = string.Format("{0}|{1}", strItemType, iPrevCount + iPageCount);
                goNext.Click += new EventHandler(btnItemPage_Click);
                objList.Add(goNext);
            }
            palItem.Controls.AddRange((Control[])objList.ToArray(typeof(Button)));
            this.palItem.Tag = strItemType;
        }

        /// <summary>
        /// 选中商品组
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnItemType_Click(object sender, EventArgs e)
        {
            // The Tag is code|level|offset|caption for breadcrumb and category buttons and for
            // category arrows.
            string tag = (sender as Button).Tag.ToString();
            string[] tags = (string[])tag.Split('|');
            // A non-empty caption marks a breadcrumb or category button, which moves the
            // breadcrumb to that level; arrows with an empty caption only page.
            if (!tags[3].Equals(""))
            {
                this.LoadItemTypeLevel(tags[0], tags[3], int.Parse(tags[1]));                
            }
            // For the '..' marker the load uses the Tag of the next-to-last breadcrumb entry
            // instead of the marker's own.
            if ((sender as Button).Text == "..")
            {
                tag = palTop.Controls[palTop.Controls.Count - 2].Tag.ToString();
                tags = (string[])tag.Split('|');
            }
            // A negative offset from a back arrow is clamped to 0 before loading.
            if (int.Parse(tags[2]) < 0)
                tags[2] = "0";
            this.LoadItemType(tags[0], int.Parse(tags[1]), int.Parse(tags[2]));
            // Focus returns to the search box; while the box is hidden the Focus call has no
            // effect.
            SetLocateFocused();
        }

        /// <summary>
        /// 翻页
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnItemPage_Click(object sender, EventArgs e)
        {
            // The Tag is code|offset, written by LoadItem's arrows.
            string tag = (sender as Button).Tag.ToString();
            string[] tags = (string[])tag.Split('|');
            this.LoadItem(tags[0], int.Parse(tags[1]));
        }

        /// <summary>
        /// 加载事件
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ItemPicker_Load(object sender, EventArgs e)
        {
            this.DoubleBuffered = true;
        }

        /// <summary>
        /// 设置数据集
        /// </summary>
        public DataSet DSTypeItem
        {
            // Must be set before the form is shown or CustomItemRange is changed: table 0 holds
            // categories and table 1 products, and every load method reads them.
            set { this.dtSource = value; }
        }
        #endregion

        #region 按键处理
        protected override bool ProcessCmdKey(ref Message msg, System.Windows.Forms.Keys keyData)
        {
            return base.ProcessCmdKey(ref msg, keyData);
        }
        #endregion

        #region 商品选中触发事件
        /// <summary>
        /// 选中商品
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnItem_Click(object sender, EventArgs e)
        {
            UFIDA.Retail.Components.gerenalEventAgrs result;
            // When SelectOpenning has subscribers, they run first with an argument naming this
            // form; setting Cancel on it stops the selection.
            if (this.selectOpenningHandler != null)
            {
                UFIDA.Retail.Components.gerenalEventAgrs arg = new UFIDA.Retail.Components.gerenalEventAgrs(this.Name, base.GetType().ToString(), "SelectFormOpenning", e);
                this.selectOpenningHandler(sender, arg);
                result = arg;
                if (result.Cancel)
                {
                    return;
                }
            }
            Button sl = sender as Button;
            string tag = sl.Tag.ToString();
            gerenalEventAgrs arg2 = new gerenalEventAgrs(this.Name, base.GetType().ToString(), "FillControl", e);
            string strService = string.Empty;
            // Both result sets come back in one batch: table 0 gives the source table for the
            // 'ItemForSale' reference, table 1 lists its field names and display descriptions.
            string cmdText = string.Format("SELECT * FROM ReferSet WITH(NOLOCK)  WHERE fchrReferName='{0}';SELECT * FROM ReferSets WITH(NOLOCK)  WHERE fchrReferName='{0}'", "ItemForSale");
            // strConn must have been set by the caller; the connection is disposed when the using
            // block ends.
            using (SqlConnection conn = new SqlConnection(this.strConn))
            {
                DataSet dt= SqlAccess.ExecuteDataset(conn, CommandType.Text, cmdText);
                System.Text.StringBuilder strField = new System.Text.StringBuilder();
                foreach (DataRow dr in dt.Tables[1].Rows)
                {
                    // Builds the select list; strService starts empty and becomes a comma after
                    // the first field, so no leading comma is written. Example: two rows give 'A
                    // AS x,B AS y'.
                    strField.AppendFormat("{0}{1} AS {2}", strService, dr["fchrFieldName"], dr["fchrDescription"]);
                    if (strService == string.Empty)
                        strService = ",";
                }
                // The table name comes from the first ReferSet row; quotes in the product ID are
                // doubled before it goes into the literal.
                cmdText = string.Format("SELECT {0} FROM {1} WITH(NOLOCK) WHERE fchrItemID='{2}'", strField, dt.Tables[0].Rows[0]["fchrTableName"], tag.Replace("'", "''"));
                DataSet dss = new DataSet("Root");
                SqlAccess.FillDataset(conn, CommandType.Text, cmdText, dss, "Root");
                // The DataSet and its table are both named Root, so GetXml wraps the row elements
                // in an outer <Root>. Substring(6, Length - 13) removes the 6-character opening
                // <Root> and the 7-character closing </Root>, and Trim strips the surrounding
                // whitespace, leaving one inner <Root> element per row.
                string temp = dss.GetXml();
                arg2.Xml = temp.Substring(6, temp.Length - 13).Trim();
                dss.Clear();
                dss.Dispose();
                dt.Clear();
                dt.Dispose();
                // FillControl receives the product's fields as that XML fragment in the argument's
                // Xml.
                if (this.fillControlHandler != null)
                {
                    this.fillControlHandler(sender, arg2);
                }
            }
        }
        #endregion

        /// <summary>
        /// 定位查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtBoxQuick_TextChanged(object sender, EventArgs e)
        {
            // Removing *, ' and ? keeps the text usable inside the LIKE patterns LoadItem builds;
            // when something was removed, assigning Text raises this handler again.
            this.txtBoxQuick.Text = txtBoxQuick.Text.Replace("*", "").Replace("'", "").Replace("?","");
            // palItem.Tag is the category LoadItem last filled; while it is null, typing reloads
            // nothing.
            if (palItem.Tag != null)
            {
                string tag = palItem.Tag.ToString();
                this.LoadItem(tag, 0);
            }
        }

        /// <summary>
        /// 定位查找
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnQuick_Click(object sender, EventArgs e)
        {
            // The search box starts hidden; this shows it and focuses it, which on touch-panel
            // setups opens the keyboard through GotFocus, and records that search is open.
            this.txtBoxQuick.Visible = true;
            this.txtBoxQuick.Focus();
            this.txtBoxQuick.SelectAll();
            this.isShowLocate = true;
        }

        /// <summary>
        /// 关闭
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnClear_Click(object sender, EventArgs e)
        {
            // Clearing the text raises TextChanged, so the grid is reloaded without the search
            // filter before the box is hidden.
            this.txtBoxQuick.Text = string.Empty;
            this.txtBoxQuick.Visible = false;
            this.isShowLocate = false;
            // On touch-panel setups the on-screen keyboard is moved back to its bottom position.
            if (Tools.GetBoolSysPara("IsTouchPanel"))
            {
                Point p = this.palQuick.PointToScreen(new Point(txtBoxQuick.Location.X, txtBoxQuick.Location.Y));
                KeyboardControl.SetPosition(KeyBoardPosition.Bottom);
            }
            // Focus goes back to the sales form when one has been supplied.
            if (formRetail != null)
            {
                formRetail.SetRefItemFocus();
            }
        }

        /// <summary>
        /// 显示软键盘
        /// </summary>
        private void ShowKeyBoard()
        {
            // Gives the breadcrumb bar's height to the category strip; HiddenKeyBoard reverses
            // this with the same two height properties.
            this.palItemType.Height = this.ItemLevelPalHeight + this.ItemTypePalHeight;
            this.palTop.Height = 0;
        }

        /// <summary>
        /// 隐藏软键盘
        /// </summary>
        private void HiddenKeyBoard()
        {
            this.palTop.Height = this.ItemLevelPalHeight;
            this.palItemType.Height = this.ItemTypePalHeight;
        }

        /// <summary>
        /// 定位查询
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtBoxQuick_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Swallows characters that carry meaning in DataTable.Select expressions or LIKE
            // patterns, such as the quote, the * and % wildcards and brackets, by marking the key
            // handled.
            string filterCharacters = "*'?%@!#$&()^|][:;<>,";
            if (filterCharacters.Contains(((char)e.KeyChar).ToString()))
            {
                e.Handled = true;
                return;
            }
        }

        /// <summary>
        /// 窗体显示时加载样式和商品
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrmItemPickerNew_Shown(object sender, EventArgs e)
        {
            // Styles are loaded first because button sizes and margins come from them.
            this.LoadStyle();
            // A null sender, as RefreshByStyle(false) passes, skips resizing and keeps the
            // previous page sizes.
            if (sender != null)
            {
                this.InitControlHeight();
                // Both values of ItemButtonDock apply the same formulas: per-line count is panel
                // width over button width plus two margins, rows are panel height over button
                // height plus one margin. Example: an 810-wide panel with 88-wide buttons and
                // margin 1 fits 810 / 90 = 9 per line, and a 325-high grid with 48-high buttons
                // fits 325 / 49 = 6 rows, so a page holds 54 buttons.
                if (Tools.GetStringSysPara("ItemButtonDock").ToLower() != "right")
                {
                    this.iItemTypeLineCount = this.palItemType.Width / (this.itemTypeStyle.ButtonWidth + this.ItemTypeMargin * 2);
                    this.iItemTypeRowCount = this.palItemType.Height / (this.itemTypeStyle.ButtonHeight + this.ItemTypeMargin);
                    this.iItemLineCount = this.palItem.Width / (this.itemStyle.ButtonWidth + this.ItemMargin * 2);
                    // This replaces any row count taken from the template's Lines attribute.
                    this.iItemRowCount = this.palItem.Height / (this.itemStyle.ButtonHeight + this.ItemMargin);
                    this.iItemTypePageCount = this.iItemTypeLineCount * this.iItemTypeRowCount;
                    this.iItemPageCount = this.iItemLineCount * this.iItemRowCount;
                }
                else//按照右侧停靠的方式去计算商品区域显示的行列数
                {
                    this.iItemTypeLineCount = this.palItemType.Width / (this.itemTypeStyle.ButtonWidth + this.ItemTypeMargin * 2);
                    this.iItemTypeRowCount = this.palItemType.Height / (this.itemTypeStyle.ButtonHeight + this.ItemTypeMargin);
                    this.iItemLineCount = this.palItem.Width / (this.itemStyle.ButtonWidth + this.ItemMargin * 2);
                    this.iItemRowCount = this.palItem.Height / (this.itemStyle.ButtonHeight + this.ItemMargin);
                    this.iItemTypePageCount = this.iItemTypeLineCount * this.iItemTypeRowCount;
                    this.iItemPageCount = this.iItemLineCount * this.iItemRowCount;
                }
            }

            // Breadcrumb and categories are rebuilt from the first level each time, which also
            // reloads the product grid at its first page.
            LoadItemTypeLevel("", "", 1);
            LoadItemType(string.Empty, 1, 0);
        }

        /// <summary>
        /// 当前样式改变时进行刷新
        /// </summary>
        /// <param name="isResetItemHeight">商品高度是否发生改变</param>
        public void RefreshByStyle(bool isResetItemHeight)
        {
            // true passes the form as sender so the Shown handler recomputes heights and page
            // sizes; false passes null so only styles and contents are reloaded.
            if (isResetItemHeight)
            {
                FrmItemPickerNew_Shown(this, null);
            }
            else
            {
                this.FrmItemPickerNew_Shown(null, null);
            }
        }
        /// <summary>
        /// 初始化控件的Height值
        /// </summary>
        public void InitControlHeight()
        {
            // The top strip is one breadcrumb button plus four margins high; the search box and
            // both buttons are that button minus two margins and sit 2 pixels from the top; the
            // category strip holds one row of category buttons plus four margins. Example: height
            // 40 and margin 2 give a 48-pixel strip and 36-pixel controls.
            this.splitContainer1.Height = this.itemLevelStyle.ButtonHeight + this.itemLevelStyle.Margin * 4;
            this.txtBoxQuick.Height = this.itemLevelStyle.ButtonHeight-this.itemLevelStyle.Margin*2;
            this.txtBoxQuick.Location = new Point(this.txtBoxQuick.Location.X, 2);
            this.btnQuick.Font = this.itemLevelStyle.ButtonFont;
            this.btnQuick.Height = this.itemLevelStyle.ButtonHeight - this.itemLevelStyle.Margin * 2;
            this.btnQuick.Location = new Point(this.btnQuick.Location.X, 2);
            this.btnClear.Font = this.itemLevelStyle.ButtonFont;
            this.btnClear.Height = this.itemLevelStyle.ButtonHeight - this.itemLevelStyle.Margin * 2;
            this.btnClear.Location = new Point(this.btnClear.Location.X, 2);
            this.palItemType.Height = this.itemTypeStyle.ButtonHeight + this.itemTypeStyle.Margin * 4;
        }

        /// <summary>
        /// 加载样式
        /// </summary>
        private void LoadStyle()
        {
            //加载按键大小和字体
            string strStyleFileName = "单据_零售单模板";
            // The template is looked up under the DataPath system parameter and resolved by
            // Tools.GetTemplateFileFullName. If that file is missing, the fallback is the bare
            // name without folder or extension, which File.Exists tests against the working
            // directory; if that is missing too, the style objects keep their defaults.
            string strFileName = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), strStyleFileName);
            strFileName= Tools.GetTemplateFileFullName(strFileName);
            if (!System.IO.File.Exists(strFileName))
            {
                strFileName = "单据_零售单";
            }
            this.LoadStyleFromFile(strFileName);
        }

        /// <summary>
        /// 从文件加载样式
        /// </summary>
        private void LoadStyleFromFile(string strFileName)
        {
            // A missing file leaves all three style objects unchanged.
            if (!System.IO.File.Exists(strFileName))
            {
                return;
            }
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc = new XmlDocument();
            // A null XmlResolver keeps the load from fetching external entities or DTDs.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(strFileName);

            #region 商品级别
            // Each of the three Button elements is optional, but when one is present every
            // attribute is read, so an attribute absent from the file takes whatever the Tools
            // getter returns for it.
            XmlElement xElementItemLevel = xmlDoc.SelectSingleNode("Root/ItemPicker/ItemLevel/Button") as XmlElement;
            if (xElementItemLevel != null)
            {
                this.itemLevelStyle.ButtonWidth = Tools.GetIntAttribute(xElementItemLevel, "Width");
                this.itemLevelStyle.ButtonHeight = Tools.GetIntAttribute(xElementItemLevel, "Height");
                this.itemLevelStyle.FontEmSize = (float)Tools.GetDoubleAttribute(xElementItemLevel, "FontSize");
                this.itemLevelStyle.FontName = Tools.GetStringAttribute(xElementItemLevel, "FontFamily");
                this.itemLevelStyle.FontStyle = Tools.GetStringAttribute(xElementItemLevel, "FontStyle");
                this.itemLevelStyle.Margin = Tools.GetIntAttribute(xElementItemLevel, "Margin");
            }
            #endregion

            #region 商品类型
            XmlElement xElementItemType = xmlDoc.SelectSingleNode("Root/ItemPicker/ItemType/Button") as XmlElement;
            if (xElementItemType != null)
            {
                this.itemTypeStyle.ButtonWidth = Tools.GetIntAttribute(xElementItemType, "Width");
                this.itemTypeStyle.ButtonHeight = Tools.GetIntAttribute(xElementItemType, "Height");
                this.itemTypeStyle.Margin = Tools.GetIntAttribute(xElementItemType, "Margin");
                this.itemTypeStyle.FontEmSize = (float)Tools.GetDoubleAttribute(xElementItemType, "FontSize");
                this.itemTypeStyle.FontName = Tools.GetStringAttribute(xElementItemType, "FontFamily");
                this.itemTypeStyle.FontStyle = Tools.GetStringAttribute(xElementItemType, "FontStyle");
            }
            #endregion

            XmlElement xElementItem = xmlDoc.SelectSingleNode("Root/ItemPicker/Item/Button") as XmlElement;
            if (xElementItem != null)
            {
                this.itemStyle.ButtonWidth = Tools.GetIntAttribute(xElementItem, "Width");
                this.itemStyle.ButtonHeight = Tools.GetIntAttribute(xElementItem, "Height");
                this.itemStyle.Margin = Tools.GetIntAttribute(xElementItem, "Margin");
                this.itemStyle.FontEmSize = (float)Tools.GetDoubleAttribute(xElementItem, "FontSize");
                this.itemStyle.FontName = Tools.GetStringAttribute(xElementItem, "FontFamily");
                this.itemStyle.FontStyle = Tools.GetStringAttribute(xElementItem, "FontStyle");
            }

            // Lines is accepted only from 2 to 8; outside that range the row count is unchanged.
            xElementItem = xmlDoc.SelectSingleNode("Root/ItemPicker/Item") as XmlElement;
            if (xElementItem != null)
            {
                int linecount = Tools.GetIntAttribute(xElementItem, "Lines");
                if (linecount >= 2 && linecount <= 8)
                {
                    this.iItemRowCount = linecount;
                }
            }
        }

        private void FrmItemPickerNew_Activated(object sender, EventArgs e)
        {

            // Re-applies control heights, as the VisibleChanged handler does.
            InitControlHeight();

        }

        /// <summary>
        /// 显示弹出界面改变的时候，因为初始化ItemType失败，所以修改控件长度。
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrmItemPickerNew_VisibleChanged(object sender, EventArgs e)
        {
            // Heights are re-applied only when the form turns visible; hiding it changes nothing.
            if (this.Visible)
            {
                this.InitControlHeight();
            }
        }

        private void backgroundWorker1_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // Runs on a worker thread and does no loading itself; it only reports two steps so the
            // work happens in ProgressChanged.
            this.backgroundWorker1.ReportProgress(1);
            this.backgroundWorker1.ReportProgress(2);        
        }

        private void backgroundWorker1_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            //移除动态图
            if (this.picAnimation != null)
            {
                // Removes the loading animation, if one was placed, once the worker finishes.
                this.Controls.Remove(this.picAnimation);
                this.Refresh();
            }
        }

        private void backgroundWorker1_ProgressChanged(object sender, System.ComponentModel.ProgressChangedEventArgs e)
        {
            // ProgressChanged is raised on the thread that started the worker, normally the UI
            // thread, so step 2 can rebuild controls: it pumps pending messages, then reloads
            // breadcrumb and categories from the first level. Step 1 does nothing.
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
            
        }
        private void txtBoxQuick_GotFocus(object sender, EventArgs e)
        {
            // Only on touch-panel setups: the keyboard is hidden, repositioned relative to the
            // search box and shown again.
            if (UFIDA.Retail.Common.Tools.GetBoolSysPara("IsTouchPanel"))
            {
                KeyboardControl.Hide();

                // Screen position of the search box's top-left corner, converted through palQuick
                // because the box is its child.
                Point p = this.palQuick.PointToScreen(new Point(txtBoxQuick.Location.X, txtBoxQuick.Location.Y));
                // For the 'buttom' dock value the keyboard opens up and left of the box, e.g. a
                // box at screen 600,700 gives 208,511; otherwise its top is placed below the
                // category strip, offset by one category button, one product button and eight
                // product margins.
                if (UFIDA.Retail.Common.Tools.GetStringSysPara("ItemButtonDock").ToLower() == "buttom")
                {
                    KeyboardControl.OpenKeyboard(p.X - 392, p.Y - 189, true, InputMode.English,UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else
                {
                    Point p2 = this.PointToScreen(new Point(palItemType.Location.X, palItemType.Location.Y));
                    KeyboardControl.OpenKeyboard(p.X - 392, p2.Y + itemTypeStyle.ButtonHeight + itemStyle.ButtonHeight + 8 * itemStyle.Margin, true, InputMode.English, UFIDA.Retail.Common.SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                //显示字母键盘
                KeyboardControl.Show();
            }
        }
        private void txtBoxQuick_LostFocus(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// 设置定位查询为焦点。
        /// </summary>
        public void SetLocateFocused()
        {
            // Selecting all lets the next typed text replace the previous search.
            txtBoxQuick.Focus();
            txtBoxQuick.SelectAll();
            
        }

        private void FrmItemPickerNew_FormClosed(object sender, FormClosedEventArgs e)
        {
        }
    }
}
