/*
 * Shows a borderless popup of ingredient buttons for a retail sales screen and applies a clicked
 * ingredient to the line selected in the owning FormRetail grid. LoadIngredient reads ingredient
 * definitions from the database and pages them by column into the first tab (fintRow 1) and the
 * second tab (fintRow 2). FillItemPanel instead pages the caller-supplied drIngredients array into
 * the second tab, with Previous/Next buttons. Every ingredient button keeps its DataRow in Tag and
 * routes to btn_Click, which validates the selected sale line and toggles a matching row in a
 * "RetailVouchIngredient" table kept in the grid's DataSet; for priced ingredients it also adds or
 * removes a separate sale line. Load reads p, iWidth, TabPageIndex and drIngredients, so they are
 * set before the form is shown, and clicks on ingredient buttons have no effect until FormRetail
 * is set.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using System.Drawing;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.RetailReceipt.Properties;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Discount;
using UFIDA.Retail.RetailReceipt;
using System.Runtime.InteropServices;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormIngedirent : Form
    {

        #region user32.dll
        private const int AW_HOR_POSITIVE = 0x00000001; //自左向右显示窗口
        private const int AW_HOR_NEGATIVE = 0x00000002; //自右向左显示窗口 
        private const int AW_VER_POSITIVE = 0x00000004; //自顶向下显示窗口
        private const int AW_VER_NEGATIVE = 0x00000008; //自下向上显示窗口
        private const int AW_CENTER = 0x00000010; // 若使用了AW_HIDE标志，则使窗口向内重叠；若未使用AW_HIDE标志，则使窗口向外扩展
        private const int AW_HIDE = 0x00010000;  //隐藏窗口
        private const int AW_ACTIVATE = 0x00020000;  //激活窗口      
        private const int AW_SLIDE = 0x00040000;     //使用滑动类型动画效果，默认为以对角线滑动的效果，若指定AW_HOR_POSITIVE或AW_HOR_NEGATIVE，则为水平滑动效果；
        //若指定AW_VER_POSITIVE或AW_VER_NEGATIVE，则为垂直滑动的效果         

        private const int AW_BLEND = 0x00080000;     //使用淡入淡出效果     
        /// <summary>
        /// Win32 AnimateWindow. Load and FormClosing both call it with a 300 ms duration and
        /// AW_CENTER | AW_ACTIVATE.
        /// </summary>
        [DllImport("user32", EntryPoint = "AnimateWindow")]
        private static extern bool AnimateWindow(IntPtr hwnd, int dwTime, int dwFlags);
        #endregion

        /// <summary>
        /// Name of the DataTable that btn_Click creates on first use inside the grid's DataSet, and
        /// that the quantity buttons look up. Each row links one ingredient to its parent sale line
        /// through fchrRVDetailParentID.
        /// </summary>
        public static string ingredientTableName = "RetailVouchIngredient";

        /// <summary>
        /// Buttons per page: 8 for the fintRow 1 ingredients in plPanel1 and 6 for the fintRow 2
        /// ingredients in plPanel2. The paging handlers step the offsets below by these amounts.
        /// </summary>
        private int ingredientTopPageSize = 8;
        private int ingredientBottomPageSize = 6;

        /// <summary>
        /// Zero-based column offsets of the page each panel shows. Offset n shows ingredients whose
        /// fintColumn lies in n+1 through n+page size.
        /// </summary>
        private int topIngredientIndex;
        private int bottomIngredientIndex;

        /// <summary>
        /// Owning sales form. btn_Click returns at once while it is null, and the quantity buttons
        /// read its selected row and its grid's DataSet.
        /// </summary>
        private FormRetail formRetail;
        private DataTable ingredientTable;
        private int tabPageIndex;

        public Image[] _BtnItemTypeBgImgs;
        public Image[] _BtnItemTypeMouseDownBgImgs;
        public Image[] _BtnItemMouseDownBgImgs;
        /// <summary>
        /// Width given to the form on Load; the height stays as designed.
        /// </summary>
        public int iWidth;
        /// <summary>
        /// Rows paged by FillItemPanel. Each one is read for ftinSource, fchrIngredientName and
        /// flotPrice, and it becomes its button's Tag, so btn_Click can copy its other columns into
        /// a sale line.
        /// </summary>
        public DataRow[] drIngredients;
        /// <summary>
        /// Screen position assigned to Location when the form loads.
        /// </summary>
        public Point p;

        public FormIngedirent()
        {
            InitializeComponent();
        }

        public FormIngedirent(Point p)
        {
            this.p = p;
        }

        private void LoadIngredient()
        {
            // Reads every ingredient whose linked item is not flagged fbitNoUsed, ordered by
            // fintRow. The display name comes from the ingredient when ftinSource is 0 and from
            // the item otherwise. flotPrice is the item's quote price, or 0 when no item matches.
            // The result also carries the item columns a sale line needs, so btn_Click can copy
            // them by name.
            string ingredientQuery = @"
                                    SELECT CASE WHEN I.ftinSource=0 THEN I.fchrIngredientName ELSE IT.fchrItemName END AS fchrIngredientName,
                                           I.fintRow,I.fintColumn,ISNULL(IT.flotQuotePrice ,0) AS flotPrice,
                                    IT.fchritemid,fchrbarcode,fbitfree1,fbitfree2,fbitfree3,fbitfree4,fbitfree5,fbitfree6,fbitfree7,fbitfree8,fbitfree9,fbitfree10,fchritemcode,
                                    fchritemname,fchrunitname,fchrlevel,fchrproducingarea,fbitotc,fintSerialNoLen,fbitbatch,fbitvalidday,flotquoteprice,fbitserialno,fbitdiscount,
                                    fintvaliddays,fchraddcode,flotVipPrice1,flotVipPrice2,flotVipPrice3,flotVipPrice4,flotVipPrice5,flotVipPrice6,ISNULL(fbitPriceCanBeModify,0) AS PriceCanBeModify,
                                    isnull(fbitVIP,0) AS fbitVIP,ftinItemModel,ftinCounterId,isnull(fbitUse,0) AS fbitUse,'' AS fchrBackID,fchrSpec,(CASE WHEN IT.fbitOTC = '0' THEN '否' ELSE '是' END) AS fbitShowOTC,fchrItemType,IT.fchrQuarter,IT.fchrYear,
                                    IT.fbitspecial,fchrItemCDef1,fchrItemCDef2,fchrItemCDef3,fchrItemCDef4,fchrItemCDef5,fchrItemCDef6,fchrItemCDef7,fchrItemCDef8,fchrItemCDef9,fchrItemCDef10,fchrItemCDef11,fchrItemCDef12,fchrItemCDef13,fchrItemCDef14,
                                    CONVERT(VARCHAR(10),fchrItemCDef15,121) AS fchrItemCDef15,CONVERT(VARCHAR(10),fchrItemCDef16,121) AS fchrItemCDef16,fchrItemTypeName,fbitIsGiftToken,fbitIsStoredCard,dbo.f_SetSpecialLevels(IT.fbitspecial) AS fbitSpecialShow, 
                                    case when ftinItemModel=0 then null else dbo.f_GetOutPosName(IT.fchrItemID)  end AS fchrPosName, case when ftinItemModel=0 then null else dbo.f_GetOutPosID(IT.fchrItemID) end AS fchrPosID,fintProcess,fchrPrinterName,fchrTemplateName,0 AS fbitIsPrint
                                    FROM Ingredient I WITH(NOLOCK) 
                                    LEFT JOIN ITEM IT WITH(NOLOCK) ON I.fchrItemID = IT.fchrItemID AND ISNULL(IT.fbitNoUsed,0) = 0
                                    LEFT OUTER JOIN dbo.ItemType WITH(NOLOCK) ON IT.fchrItemTypeID = dbo.ItemType.fchrItemTypeID 
                                    LEFT OUTER JOIN dbo.PrintType WITH(NOLOCK) ON IT.fchrPrintTypeID = dbo.PrintType.fchrPrintTypeID 
                                    LEFT OUTER JOIN dbo.PrintTypeToPrinter WITH(NOLOCK) ON dbo.PrintTypeToPrinter.fchrPrintTypeID = dbo.PrintType.fchrPrintTypeID 
                                    WHERE ISNULL(IT.fbitNoUsed,0) = 0 ORDER BY I.fintRow ASC";
            ingredientTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, ingredientQuery);
            // Starts both panels at their first page, which covers columns 1 to 8 on top and 1 to
            // 6 on the bottom.
            DoLoadTopIngredient(0);
            DoLoadBottomIngredient(0);
        }

        /// <summary>
        /// Shows one page of fintRow 1 ingredients in plPanel1 and returns true. It returns false
        /// and leaves the panel untouched when the table is empty or no ingredient falls in the
        /// page, which lets the paging handlers undo their step.
        /// </summary>
        private bool DoLoadTopIngredient(int index)
        {
            bool result = false;
            if (ingredientTable != null && ingredientTable.Rows.Count > 0)
            {
                // Example: index 8 with page size 8 gives the filter fintColumn>=9 AND
                // fintColumn<17, so columns 9 to 16.
                DataRow[] indRows = ingredientTable.Select(string.Format("fintRow=1 AND fintColumn>={0} AND fintColumn <{1}", index + 1, index + 1 + ingredientTopPageSize));
                DataRow indRow = null;
                if (indRows != null && indRows.Length > 0)
                {
                    // Clearing only after matching rows are found keeps the last real page on
                    // screen when paging runs past either end.
                    plPanel1.Controls.Clear();

                    for (int i = 0; i < indRows.Length; i++)
                    {
                        indRow = indRows[i];

                        UButton btn = new UButton();
                        btn.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
                        btn.ForeColor = Color.Black;
                        btn.TextWrap = false;
                        btn.BackColor = Color.FromArgb(233, 248, 251);
                        btn.BorderColor = Color.FromArgb(157, 189, 231);
                        btn.MouseDownBackColor = Color.FromArgb(201, 229, 251);
                        btn.Width = 60;
                        btn.Height = 43;
                        btn.Text = Tools.GetStringColumnValue(indRow["fchrIngredientName"]);
                        btn.Name = Tools.GetStringColumnValue(indRow["fchrIngredientName"]);
                        // btn_Click reads this row back from Tag. The top buttons show the name
                        // only, without a price.
                        btn.Tag = indRow;
                        btn.Click += new EventHandler(btn_Click);
                        btn.Tag = indRow;

                        plPanel1.Controls.Add(btn);
                    }
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Same paging as DoLoadTopIngredient, but for fintRow 2 ingredients in plPanel2, with 6
        /// per page and wider buttons whose text adds a second line with the price.
        /// </summary>
        private bool DoLoadBottomIngredient(int index)
        {
            bool result = false;
            if (ingredientTable != null && ingredientTable.Rows.Count > 0)
            {
                DataRow[] indRows = ingredientTable.Select(string.Format("fintRow=2 AND fintColumn>={0} AND fintColumn <{1}", index + 1, index + 1 + ingredientBottomPageSize));
                DataRow indRow = null;
                string text = string.Empty;
                if (indRows != null && indRows.Length > 0)
                {
                    plPanel2.Controls.Clear();

                    for (int i = 0; i < indRows.Length; i++)
                    {
                        indRow = indRows[i];

                        UButton bt = new UButton();
                        bt.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
                        bt.ForeColor = Color.Black;
                        bt.TextWrap = false;
                        bt.BackColor = Color.FromArgb(233, 248, 251);
                        bt.BorderColor = Color.FromArgb(157, 189, 231);
                        bt.MouseDownBackColor = Color.FromArgb(201, 229, 251);
                        bt.Width = 70;
                        bt.Height = 43;
                        text = Tools.GetStringColumnValue(indRow["fchrIngredientName"]) + "\r\n￥" + Tools.GetDblColumnValue(indRow["flotPrice"]).ToString(SysPara.FormatPrice());
                        // Shortens the price text. If the formatted price is 5.00 and
                        // PriceDecimalDigits is 2, every ".00" in the text is removed, giving
                        // "￥5". Otherwise a single trailing zero is dropped, so 5.50 becomes
                        // "5.5".
                        if (text.LastIndexOf("." + new string('0', Tools.GetIntSysPara("PriceDecimalDigits"))) > 0)
                        {
                            text = text.Replace("." + new string('0', Tools.GetIntSysPara("PriceDecimalDigits")), "");
                        }
                        else
                            if (text.EndsWith("0"))
                            {
                                text = text.Remove(text.LastIndexOf("0"));
                            }
                        bt.Text = text;
                        bt.Name = Tools.GetStringColumnValue(indRow["fchrIngredientName"]);
                        bt.Click += new EventHandler(btn_Click);
                        bt.Tag = indRow;
                        plPanel2.BackColor = Color.FromArgb(242, 246, 252);
                        plPanel2.Controls.Add(bt);
                    }
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Attaches the clicked ingredient to the selected sale line, or detaches it if the same
        /// ingredient at the same price is already attached. The guards run first and each shows a
        /// message and returns. After any change, the parent line's name is rebuilt to list its
        /// zero-priced ingredients, and focus goes back to the sales form.
        /// </summary>
        private void btn_Click(object sender, EventArgs e)
        {
            if (this.formRetail != null)
            {
                DataRow indRow = (sender as UButton).Tag as DataRow;
                double temp = Tools.GetDblColumnValue(indRow["flotPrice"]);

                // While formRetail.PickUpSelfDoing is set, no ingredient is added. Message PL0006
                // is used during a deposit return and PL0001 otherwise.
                if (formRetail.PickUpSelfDoing)
                {
                    if (ItemData.CurReturnType == ReturnType.rtDepositReturn)
                    {
                        ItemData.MessageBox("配料","PL0006");
                    }
                    else
                    {
                        ItemData.MessageBox("配料","PL0001");
                    }
                    return;
                }

                // Presell states 1 or 2 and states 5 or 6 are refused, each pair with its own
                // message.
                if (this.formRetail.ItemData.PresellState == 1
                    || this.formRetail.ItemData.PresellState == 2)
                {
                    ItemData.MessageBox("配料","PL0002");
                    return;
                }
                if (this.formRetail.ItemData.PresellState == 5 ||
                    this.formRetail.ItemData.PresellState == 6)
                {
                    ItemData.MessageBox("配料","PL0003");
                    return;
                }
                // A promotion combination or an active discount state on the bill only blocks
                // priced ingredients. The temp != 0 test lets free ones through.
                string protModelId = Tools.GetStringColumnValue(formRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
                if (!protModelId.Equals("") && temp != 0)
                {
                    ItemData.MessageBox("配料","PL0005");
                    return;
                }
                if (Tools.GetBoolColumnValue(formRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态")) && temp != 0)
                {
                    ItemData.MessageBox("配料","PL0004");
                    return;
                }
               

                DataTable dt = null;
                // RowIndex is tested first so Rows[-1] is never read. A line with an empty
                // fchrItemID counts as no selection.
                if (formRetail.RowIndex < 0 || Tools.GetStringColumnValue(formRetail.ItemData.Rows[formRetail.RowIndex]["fchrItemID"]).Length == 0)
                {
                    RetailMessageBox.ShowExclamation("当前没有选择商品，无法增加配料！");
                    return;
                }
                if (Tools.GetStringColumnValue(formRetail.ItemData.Rows[formRetail.RowIndex]["fchrPromotionID"]).Length > 0 && temp != 0)
                {
                    RetailMessageBox.ShowExclamation("促销组合的商品不适用配料！");
                    return;
                }
                if (!Tools.GetBoolColumnValue(formRetail.ItemData.Rows[formRetail.RowIndex]["fbitIngredient"]))
                {
                    RetailMessageBox.ShowExclamation("当前选择的商品不适用配料！");
                    return;
                }
                // Only a quantity of exactly 1 or -1 passes here. The next check then rejects -1,
                // so ingredients attach only to a single sold unit.
                if (Math.Abs(Tools.GetDblColumnValue(formRetail.ItemData.Rows[formRetail.RowIndex]["flotQuantity"])) != 1)
                {
                    RetailMessageBox.ShowExclamation("当前选择的商品行数量不允许添加配料，\r\n请将数量修改为1再继续！");
                    return;
                }
                if (Tools.GetDblColumnValue(formRetail.ItemData.Rows[formRetail.RowIndex]["flotQuantity"]) < 0)
                {
                    RetailMessageBox.ShowExclamation("退货商品行不允许添加配料！");
                    return;
                }

                // The ingredient table lives in the same DataSet as the grid's source table. It is
                // built with its seven columns the first time any ingredient is clicked.
                DataSet ds = (formRetail.myGridView.DataSource as DataTable).DataSet;
                if (!ds.Tables.Contains(ingredientTableName))
                {
                    dt = new DataTable();
                    dt.TableName = ingredientTableName;
                    dt.Columns.Add("fchrRetailVouchIngredientID", typeof(Guid));
                    dt.Columns.Add("fchrRetailVouchID", typeof(Guid));
                    dt.Columns.Add("fchrRVDetailParentID", typeof(Guid));
                    dt.Columns.Add("fchrRetailVouchDetailID", typeof(Guid));
                    dt.Columns.Add("fchrIngredientName", typeof(string));
                    dt.Columns.Add("flotQuantity", typeof(double));
                    dt.Columns.Add("flotPrice", typeof(double));
                    ds.Tables.Add(dt);
                }

                DataRow pdr = formRetail.ItemData.Rows[formRetail.RowIndex];

                dt = ds.Tables[ingredientTableName];
                // The same parent line, name and price means the ingredient is already attached,
                // so this click removes it. Single quotes in the name are doubled for the Select
                // filter syntax.
                DataRow[] drs = dt.Select(string.Format("fchrRVDetailParentID='{0}' and fchrIngredientName='{1}' and flotPrice='{2}'", Tools.GetStringColumnValue(pdr["fchrRetailVouchDetailID"]), Tools.GetStringColumnValue(indRow["fchrIngredientName"]).Replace("'", "''"), Tools.GetDblColumnValue(indRow["flotPrice"])));
                DataRow[] pdrs;
                if (drs != null && drs.Length > 0)
                {
                    // A priced ingredient's sale line shares the ingredient row's
                    // fchrRetailVouchDetailID, so both are deleted together. Zero-priced
                    // ingredients have no sale line to find.
                    pdrs = formRetail.ItemData.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(drs[0]["fchrRetailVouchDetailID"])));
                    if (pdrs != null && pdrs.Length > 0)
                    {
                        pdrs[0].Delete();
                    }
                    drs[0].Delete();
                }
                else
                {
                    // New ingredient rows start at quantity 1. The new fchrRetailVouchDetailID
                    // also becomes the GUID and detail ID of the sale line when the price is
                    // positive.
                    DataRow dr = dt.NewRow();
                    dr["fchrRVDetailParentID"] = pdr["fchrRetailVouchDetailID"];
                    dr["fchrRetailVouchIngredientID"] = Guid.NewGuid().ToString();
                    dr["fchrIngredientName"] = indRow["fchrIngredientName"];
                    dr["flotQuantity"] = 1;
                    dr["flotPrice"] = indRow["flotPrice"];
                    dr["fchrRetailVouchDetailID"] = Guid.NewGuid().ToString();
                    dt.Rows.Add(dr);

                    // Only ingredients with a positive price become sale lines. Zero-priced ones
                    // appear instead in the parent's name further down.
                    if (Tools.GetDblColumnValue(dr["flotPrice"]) > 0)
                    {
                        DataRow newRow = formRetail.ItemData.NewRow();
                        newRow["GUID"] = dr["fchrRetailVouchDetailID"];
                        newRow["fchrRetailVouchDetailID"] = dr["fchrRetailVouchDetailID"];
                        // Copies every ItemData column whose name also exists in the ingredient
                        // row's table. The item name gets a "(配)" prefix so the line reads as an
                        // ingredient.
                        for (int i = 0; i < formRetail.ItemData.Columns.Count; i++)
                        {
                            if (indRow.Table.Columns.Contains(formRetail.ItemData.Columns[i].ColumnName))
                            {
                                if (string.Compare(formRetail.ItemData.Columns[i].ColumnName, "fchrItemName", true) == 0)
                                {
                                    newRow[formRetail.ItemData.Columns[i].ColumnName] = "(配)" + indRow[formRetail.ItemData.Columns[i].ColumnName];
                                }
                                else
                                {
                                    newRow[formRetail.ItemData.Columns[i].ColumnName] = indRow[formRetail.ItemData.Columns[i].ColumnName];
                                }
                            }
                        }
                        // The new line is placed directly below its parent. It is then initialised
                        // and discounted, and the totals are redrawn, in that order.
                        formRetail.ItemData.Rows.InsertAt(newRow, formRetail.RowIndex + 1);
                        ModelItem itemModel = formRetail.ItemData[formRetail.RowIndex + 1];
                        formRetail.ItemData.IniModelItem(formRetail.RowIndex + 1, false);
                        formRetail.DiscountForOutside(ref itemModel);
                        this.FormRetail.DiplayTotal();
                    }
                }

                // Removes the suffix from the last "(" onward, which is a suffix this method may
                // have added earlier. A "(" at position 0 is left in place.
                if (Tools.GetStringColumnValue(pdr["fchrItemName"]).EndsWith(")"))
                {
                    string temp1 = Tools.GetStringColumnValue(pdr["fchrItemName"]);
                    int index = temp1.LastIndexOf("(");
                    if (index > 0)
                    {
                        pdr["fchrItemName"] = temp1.Substring(0, index);
                    }
                }

                // Select skips deleted rows, so only the current zero-priced ingredients are
                // listed. Example: "Tea" with "Ice" and "Sugar" becomes "Tea(Ice;Sugar)"; clicking
                // Ice again leaves "Tea(Sugar)", and removing both leaves "Tea".
                DataRow[] zeroDrs = dt.Select(string.Format("fchrRVDetailParentID='{0}' and flotPrice=0", Tools.GetStringColumnValue(pdr["fchrRetailVouchDetailID"])));
                if (zeroDrs != null && zeroDrs.Length > 0)
                {
                    pdr["fchrItemName"] = Tools.GetStringColumnValue(pdr["fchrItemName"]) + "(";
                    for (int i = 0; i < zeroDrs.Length; i++)
                    {
                        if (i != zeroDrs.Length - 1)
                            pdr["fchrItemName"] = Tools.GetStringColumnValue(pdr["fchrItemName"]) + Tools.GetStringColumnValue(zeroDrs[i]["fchrIngredientName"]) + ";";
                        else
                            pdr["fchrItemName"] = Tools.GetStringColumnValue(pdr["fchrItemName"]) + Tools.GetStringColumnValue(zeroDrs[i]["fchrIngredientName"]);
                    }
                    pdr["fchrItemName"] = Tools.GetStringColumnValue(pdr["fchrItemName"]) + ")";
                }
                this.formRetail.SetRefItemFocus();
            }
        }
  
        /// <summary>
        /// Shows or hides the tab control that holds both panels; the form itself stays open.
        /// </summary>
        public bool ShowIngredientPanel
        {
            get
            {
                return this.tabControl1.Visible;
            }
            set
            {
                this.tabControl1.Visible = value;
            }
        }

        /// <summary>
        /// Next page of top ingredients. If the step lands on an empty page, the offset is
        /// restored; for example, 0 goes to 8 and back to 0 when no column from 9 to 16 exists.
        /// </summary>
        private void button4_Click(object sender, EventArgs e)
        {
            topIngredientIndex += ingredientTopPageSize;
            if (!DoLoadTopIngredient(topIngredientIndex))
            {
                topIngredientIndex -= ingredientTopPageSize;
            }
        }

        /// <summary>
        /// Previous page of top ingredients. From offset 0 the step to -8 selects columns -7 to 0;
        /// if none exist, the offset returns to 0.
        /// </summary>
        private void button3_Click(object sender, EventArgs e)
        {
            topIngredientIndex -= ingredientTopPageSize;
            if (!DoLoadTopIngredient(topIngredientIndex))
            {
                topIngredientIndex += ingredientTopPageSize;
            }
        }
        /// <summary>
        /// Adds one unit to the selected line when that line is a priced ingredient. The ingredient
        /// row and its sale line are both raised, and the discount is then recomputed for that
        /// line.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            if (formRetail.RowIndex < 0)
            {
                return;
            }
            DataRow row = formRetail.ItemData.Rows[formRetail.RowIndex];
            if (Tools.GetStringColumnValue(row["fchrItemID"]).Length == 0)
            {
                return;
            }
            DataSet ds = (formRetail.myGridView.DataSource as DataTable).DataSet;
            DataTable dt = ds.Tables[ingredientTableName];
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }
            DataRow[] rows = dt.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(row["fchrRetailVouchDetailID"])));
            // Only priced ingredients have their own sale line; free ones and ordinary items fall
            // through without change.
            if (rows != null && rows.Length > 0 && Tools.GetDblColumnValue(rows[0]["flotPrice"]) > 0)
            {
                rows[0]["flotQuantity"] = Tools.GetDblColumnValue(rows[0]["flotQuantity"]) + 1;
                DataRow[] temps = formRetail.ItemData.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(rows[0]["fchrRetailVouchDetailID"])));
                if (temps != null && temps.Length > 0)
                {
                    temps[0]["flotQuantity"] = Tools.GetDblColumnValue(temps[0]["flotQuantity"]) + 1;
                    int index = formRetail.ItemData.Rows.IndexOf(temps[0]);
                    ModifyQuantity item = new ModifyQuantity();
                    ModelItem itemModel = formRetail.ItemData[index];

                    item.DoItemDiscount(ref itemModel);
                }
            }
        }
        /// <summary>
        /// Removes one unit from the selected priced ingredient line in the same way as
        /// button1_Click.
        /// </summary>
        private void button2_Click(object sender, EventArgs e)
        {
            if (formRetail.RowIndex < 0)
            {
                return;
            }
            DataRow row = formRetail.ItemData.Rows[formRetail.RowIndex];
            if (Tools.GetStringColumnValue(row["fchrItemID"]).Length == 0)
            {
                return;
            }
            DataSet ds = (formRetail.myGridView.DataSource as DataTable).DataSet;
            DataTable dt = ds.Tables[ingredientTableName];
            if (dt == null || dt.Rows.Count == 0)
            {
                return;
            }
            DataRow[] rows = dt.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(row["fchrRetailVouchDetailID"])));
            if (rows != null && rows.Length > 0 && Tools.GetDblColumnValue(rows[0]["flotPrice"]) > 0)
            {
                // The quantity is only lowered while it stays above zero. At 1, the next press
                // deletes the grid line through formRetail.BillEvents instead.
                if (Tools.GetDblColumnValue(rows[0]["flotQuantity"]) - 1 > 0)
                {
                    rows[0]["flotQuantity"] = Tools.GetDblColumnValue(rows[0]["flotQuantity"]) - 1;
                    DataRow[] temps = formRetail.ItemData.Select(string.Format("fchrRetailVouchDetailID='{0}'", Tools.GetStringColumnValue(rows[0]["fchrRetailVouchDetailID"])));
                    if (temps != null && temps.Length > 0)
                    {
                        temps[0]["flotQuantity"] = Tools.GetDblColumnValue(temps[0]["flotQuantity"]) - 1;

                        int index = formRetail.ItemData.Rows.IndexOf(temps[0]);
                        ModifyQuantity item = new ModifyQuantity();
                        ModelItem itemModel = formRetail.ItemData[index];
                        item.DoItemDiscount(ref itemModel);
                    }
                }
                else
                {
                    formRetail.BillEvents.DeleteGridLine();
                }
            }
        }

        /// <summary>
        /// Tab selected when the form loads.
        /// </summary>
        public int TabPageIndex
        {
            get { return tabPageIndex; }
            set { tabPageIndex = value; }
        }

        public FormRetail FormRetail
        {
            get { return formRetail; }
            set { formRetail = value; }
        }

        /// <summary>
        /// Previous page of bottom ingredients, using the same step-and-undo scheme as
        /// button3_Click.
        /// </summary>
        private void uButton7_Click(object sender, EventArgs e)
        {
            bottomIngredientIndex -= ingredientBottomPageSize;
            if (!DoLoadBottomIngredient(bottomIngredientIndex))
            {
                bottomIngredientIndex += ingredientBottomPageSize;
            }
        }

        /// <summary>
        /// Next page of bottom ingredients, using the same step-and-undo scheme as button4_Click.
        /// </summary>
        private void uButton8_Click(object sender, EventArgs e)
        {
            bottomIngredientIndex += ingredientBottomPageSize;
            if (!DoLoadBottomIngredient(bottomIngredientIndex))
            {
                bottomIngredientIndex -= ingredientBottomPageSize;
            }
        }

        /// <summary>
        /// Paging state for FillItemPanel. Each fill recomputes all of these except
        /// palItemPageNumber, which only the Previous and Next buttons change.
        /// </summary>
        private int palItemRows = 1;
        private int palItemCols = 1;
        private int palItemTotalRecord = 1;
        private int palItemPageSize = 1;
        private int palItemTotalPage = 1;
        private int palItemPageNumber = 1;
        /// <summary>
        /// Fills plPanel2 with one page of drIngredients. The number of slots is set by how many 70
        /// x 43 buttons, with margins, fit in the panel. The first slot holds Previous and the last
        /// holds Next when those are needed. Nothing changes when drIngredients is null or empty.
        /// </summary>
        private void FillItemPanel()
        {
            if (drIngredients == null || drIngredients.Length == 0)
                return;

            this.plPanel2.Controls.Clear();
            // Example: a 392 x 127 panel with margins of 3 gives 127/49 = 2 rows and 392/76 = 5
            // columns, so 10 slots.
            palItemRows = plPanel2.Height / (plPanel2.Margin.Top * 2 + 43);
            palItemCols = plPanel2.Width / (plPanel2.Margin.Left * 2 + 70);
            palItemTotalRecord = drIngredients.Length;
            palItemPageSize = palItemRows * palItemCols;

            if (palItemTotalRecord <= palItemPageSize)
                palItemTotalPage = 1;
            else
            {
                // With several pages, page 1 holds pageSize-1 items plus Next, and each later page
                // frees pageSize-2 slots for items. Example: 30 items and 10 slots leave 21 after
                // page 1. 21/8 gives 2 with remainder 5, so there are 4 pages holding 9, 8, 8 and
                // 5 items. A remainder of 0 or 1 still fits on the last page, because that page
                // has no Next button.
                int tempValue = (palItemTotalRecord - (palItemPageSize - 1)) % (palItemPageSize - 2);
                if (tempValue <= 1)
                    palItemTotalPage = (palItemTotalRecord - (palItemPageSize - 1)) / (palItemPageSize - 2) + 1;
                else
                    palItemTotalPage = (palItemTotalRecord - (palItemPageSize - 1)) / (palItemPageSize - 2) + 2;
            }

            bool showPrevious = true;
            bool showNext = true;
            int startIndex = 0;
            int endIndex = 0;
            // Sets the index range and the navigation buttons for page 1, the last page, or a
            // middle page.
            if (palItemPageNumber == 1)
            {
                startIndex = 0;
                endIndex = palItemPageSize - 1;
                if (palItemTotalPage == 1)
                {
                    showPrevious = false;
                    showNext = false;
                    endIndex = palItemTotalRecord - 1;
                }
                else
                {
                    showPrevious = false;
                    showNext = true;
                }
            }
            else if (palItemPageNumber == palItemTotalPage)
            {
                // Skips the pageSize-1 items of page 1 and pageSize-2 items for each page in
                // between. In the example above, page 4 starts at 9 + 2*8 = 25.
                startIndex = palItemPageSize - 1 + (palItemPageNumber - 2) * (palItemPageSize - 2);
                endIndex = palItemTotalRecord - 1;
                showPrevious = true;
                showNext = false;
            }
            else
            {
                startIndex = palItemPageSize - 1 + (palItemPageNumber - 2) * (palItemPageSize - 2);
                endIndex = startIndex + palItemPageSize - 2;
                showPrevious = true;
                showNext = true;
            }

            int itemOrder = startIndex;

            // The loop count caps each page at pageSize controls. The break stops early on a short
            // last page or a single page.
            for (int k = 1; k <= palItemPageSize; k++)
            {
                if (k == 1)
                {
                    if (showPrevious)
                        plPanel2.Controls.Add(GetButtonPrevious());
                    else
                        plPanel2.Controls.Add(GetButtonIngredient(drIngredients[itemOrder++]));
                }
                else if (k == palItemPageSize)
                {
                    if (showNext)
                        plPanel2.Controls.Add(GetButtonNext());
                    else
                        plPanel2.Controls.Add(GetButtonIngredient(drIngredients[itemOrder++]));
                }
                else
                {
                    plPanel2.Controls.Add(GetButtonIngredient(drIngredients[itemOrder++]));
                }
                if (itemOrder > endIndex)
                    break;
            }
        }

        /// <summary>
        /// Builds the Previous button. Its click moves back one page, never below 1, and refills
        /// the panel.
        /// </summary>
        private UButton GetButtonPrevious()
        {
            UButton btnPrevious = new UButton();
            btnPrevious.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            btnPrevious.ForeColor = Color.Black;
            btnPrevious.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0305;
            btnPrevious.BackColor = Color.FromArgb(233, 248, 251);
            btnPrevious.BorderColor = Color.FromArgb(157, 189, 231);
            btnPrevious.MouseDownBackColor = Color.FromArgb(201, 229, 251);
            btnPrevious.Image = Resources.pageUpIcon;
            btnPrevious.TextImageRelation = TextImageRelation.ImageBeforeText;
            btnPrevious.TextImagePadding = 2;
            btnPrevious.Width = 70;
            btnPrevious.Height = 43;
            btnPrevious.Location = new Point(plPanel2.Margin.Left, plPanel2.Margin.Top);
            btnPrevious.Click += new EventHandler((object sender, EventArgs args) =>
            {
                palItemPageNumber = palItemPageNumber - 1;
                if (palItemPageNumber <= 0)
                {
                    palItemPageNumber = 1;
                }
                this.FillItemPanel();
            });
            return btnPrevious;
        }

        /// <summary>
        /// Builds an ingredient button for FillItemPanel that carries its row in Tag and goes to
        /// btn_Click, the same as the database-loaded buttons.
        /// </summary>
        private UButton GetButtonIngredient(DataRow drIngredient)
        {
            string buttonStr = string.Empty;
            UButton btn = new UButton();
            btn.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            btn.BackColor = Color.FromArgb(233, 248, 251);
            btn.ForeColor = Color.Black;
            btn.BorderColor = Color.FromArgb(157, 189, 231);
            btn.MouseDownBackColor = Color.FromArgb(201, 229, 251);
            btn.TextWrap = false;
            // When ftinSource is 1, the price follows the name directly on one line and is
            // shortened like the bottom-panel text. Otherwise only the name is shown.
            if (Tools.GetIntColumnValue(drIngredient["ftinSource"]) == 1)
            {
                buttonStr = Tools.GetStringColumnValue(drIngredient["fchrIngredientName"]) + Tools.GetDblColumnValue(drIngredient["flotPrice"]).ToString(SysPara.FormatPrice());
                if (buttonStr.LastIndexOf("." + new string('0', Tools.GetIntSysPara("PriceDecimalDigits"))) > 0)
                {
                    buttonStr = buttonStr.Replace("." + new string('0', Tools.GetIntSysPara("PriceDecimalDigits")), "");
                }
                else
                    if (buttonStr.EndsWith("0"))
                    {
                        buttonStr = buttonStr.Remove(buttonStr.LastIndexOf("0"));
                    }
                btn.Text = buttonStr;
            }
            else
            {
                btn.Text = drIngredient["fchrIngredientName"].ToString();
            }
            btn.Width = 70;
            btn.Height = 43;
            btn.TabStop = false;
            btn.Click += new EventHandler(btn_Click);
            btn.Tag = drIngredient;
            return btn;
        }

        /// <summary>
        /// Builds the Next button. Its click moves forward one page, never past palItemTotalPage,
        /// and refills the panel.
        /// </summary>
        private UButton GetButtonNext()
        {
            UButton btnNext = new UButton();
            btnNext.Font = new Font("微软雅黑", 10.5F, FontStyle.Bold, GraphicsUnit.Point);
            btnNext.ForeColor = Color.Black;
            btnNext.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0306;
            btnNext.BackColor = Color.FromArgb(233, 248, 251);
            btnNext.BorderColor = Color.FromArgb(157, 189, 231);
            btnNext.MouseDownBackColor = Color.FromArgb(201, 229, 251);
            btnNext.Image = Resources.pageDnIcon;
            btnNext.TextImageRelation = TextImageRelation.TextBeforeImage;
            btnNext.TextImagePadding = 2;
            btnNext.Width = 70;
            btnNext.Height = 43;
            btnNext.Location = new Point(plPanel2.Margin.Left, plPanel2.Margin.Top);
            btnNext.Click += new EventHandler((object sender, EventArgs args) =>
            {
                palItemPageNumber = palItemPageNumber + 1;
                if (palItemPageNumber > palItemTotalPage)
                {
                    palItemPageNumber = palItemTotalPage;
                }
                this.FillItemPanel();
            });
            return btnNext;
        }

        /// <summary>
        /// Applies the caller's position, width and tab, fills the item panel from drIngredients,
        /// then plays the opening animation.
        /// </summary>
        private void FormIngedirent_Load(object sender, EventArgs e)
        {
            this.Location = p;
            this.Size = new Size(iWidth, this.Height);
            this.tabControl1.SelectedIndex = this.TabPageIndex;
            this.FillItemPanel();
            FormIngedirent.AnimateWindow(this.Handle, 300, AW_CENTER | AW_ACTIVATE);
        }

        /// <summary>
        /// Runs AnimateWindow with the same 300 ms flags as Load before the form closes.
        /// </summary>
        private void FormIngedirent_FormClosing(object sender, FormClosingEventArgs e)
        {
            FormIngedirent.AnimateWindow(this.Handle, 300, AW_CENTER | AW_ACTIVATE);
        }

        /// <summary>
        /// Keeps the tab control as wide as the form, because Load may have resized the form
        /// through iWidth.
        /// </summary>
        private void FormIngedirent_Activated(object sender, EventArgs e)
        {
            this.tabControl1.Width = this.Width;
        }
    }
}
