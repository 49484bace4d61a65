/*
 * Holds the detail lines of a retail document as a DataTable named DTDetail, whose columns are
 * built from an XML layout when XmlItemNode is set. InsertByRow copies fields from a source row
 * into an existing row, guided by an XML structure node. It converts the values by type code,
 * stamps a fresh GUID, sets the item kind, and then hands the row to IniModelItem. Callers read
 * lines back as ModelItem wrappers through the integer or GUID indexers. DataTotals walks the live
 * rows and rebuilds the money and quantity totals that the total properties expose, or delegates
 * to DataTotalsByCompute when computeSumOutSide is set. The remaining fields carry promotion,
 * gift, presell and store state that the rest of the partial class reads and writes.
 */
using System;
using System.Data;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Collections;
using System.Runtime.Serialization;
using UFIDA.Retail;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 单据明细
    /// </summary>
    [Serializable]
    public partial class ItemData : DataTable
    {
        public string maxItemStocksUpdate = string.Empty;

        #region 属性
        private string fchrEmployeeID = "";
        private string fchrEmployeeCode = "";
        private string fchrEmployeeName = "";
        public bool NoNeedToComputeVipPoint
        {
            get { return noNeedToComputeVipPoint; }
            set { noNeedToComputeVipPoint = value; }
        }
        private bool noNeedToComputeVipPoint = false;
        private URefControl txtRefControl = new URefControl();
        #region Members
        /// <summary>
        /// When true, DataTotals clears every total and then fills only quantity, sell money,
        /// discount and receivable through DataTable.Compute. The per-row loop is skipped, so the
        /// scene, card-type, promotion and efface totals stay at zero.
        /// </summary>
        public bool computeSumOutSide = false;//是否外部计算汇总
        /// <summary>
        /// Running totals owned by DataTotals. Each one is reset to zero at the start of every call
        /// and rebuilt row by row, so values written through the public setters last only until the
        /// next recalculation.
        /// </summary>
        private double dbFactSellMoneyTotal = 0;
        private double dbQuantityTotal = 0;
        private double dbAccountReceivableTotal = 0;
        private double dbDiscountMoneyTotal = 0;
        private double dbSceneDiscountMoneyTotal = 0;
        private double dbCardTypeDisMoneyTotal = 0;
        private double dbSalesPromotionMoneyTotal = 0;
        private double dbEffaceMoneyTotal = 0;//折扣折

        /// <summary>
        /// Static, so one layout node is shared by every ItemData instance. Setting XmlItemNode on
        /// any table changes what XmlItemNode returns on all the others.
        /// </summary>
        public static XmlElement xmlNodeInfo;
        private static XmlElement xmlRetailMessage;
        private System.Windows.Forms.DataGridView objItemGridView;
        private bool Isdynamic = false;
        public ModelRetailVouch mainRetailVouch;
        private string promotionCode;
        private string promotionName;
        /// <summary>
        /// Group quantity defaults to 1 rather than 0, so a table that never sets ProGroupNum still
        /// reports a single group.
        /// </summary>
        private double progroupnum = 1;

        private string groupOrAddCode;//组或值单编码
        #endregion

        #region Constructors
        /// <summary>
        /// Constructor
        /// </summary>
        public ItemData()
        {
            // Only the parameterless constructor names the table. Columns come later, when
            // XmlItemNode is assigned.
            TableName = "DTDetail";
        }
        #endregion

        /// <summary>
        /// Serialization constructor. With no explicit base call, C# chains to the parameterless
        /// DataTable constructor, so nothing is read back from info here and the table name is not
        /// set either.
        /// </summary>
        protected ItemData(SerializationInfo info, StreamingContext context)
        {

        }
        #endregion
        #region 赠品数量
        /// <summary>
        /// 是否参与多个赠品的选择
        /// true：参与；false：不参与
        /// </summary>
        public bool IsMutilLargessSelect = false;

        /// <summary>
        /// 促销活动是否选择结束
        /// true:是
        /// false：否
        /// </summary>
        public bool IsFinishedLargess = false;

        /// <summary>
        /// 使用F3是否删除所有促销赠品
        /// true:是
        /// false:否
        /// </summary>
        public bool IsDeleteAllLargess = false;

        /// <summary>
        /// 已选择商品的总金额
        /// </summary>
        public double AllMoneyForSelectItem = 0.0;
        #endregion


        /// <summary>
        /// Raised by the LargessAreaSQL setter after the new SQL is stored. The sender argument is
        /// the SQL string itself and the event args are null.
        /// </summary>
        public EventHandler LargessAreaSQLChanged;

        private string largessAreaSQL = "";
        /// <summary>
        /// 赠品范围SQL
        /// </summary>
        public string LargessAreaSQL
        {
            get { return this.largessAreaSQL; }
            set
            {
                // The value is stored before the event fires, so handlers that read LargessAreaSQL
                // already see the new text. The handler runs on every assignment, even when the
                // text has not changed.
                largessAreaSQL = value;
                if (LargessAreaSQLChanged != null)
                {
                    LargessAreaSQLChanged(largessAreaSQL, null);
                }
            }
        }

        /// <summary>
        /// 所有赠品SQL
        /// </summary>
        public string AllLargessSQL = "";


        /// <summary>
        /// 计数器（统计相同赠品的数量）
        /// </summary>
        [NonSerialized]
        public ArrayList LargessCounters;


        #region 值集（用于价格折扣区间）
        /// <summary>
        /// 促销方案ID
        /// </summary>
        public string PromotionPloyDetailID = "";

        /// <summary>
        /// 范围SQL（对应销售订单）
        /// </summary>
        public string ItemRangeSQL = "";

        #endregion

        #region 促销
        /// <summary>
        /// 标识促销优惠券功能的优惠率是精确到单个展开行还是组
        /// </summary>
        private bool isQuikeQueryStaticPG = false;
        /// <summary>
        /// isQuikeQueryStaticPG
        /// </summary>
        public bool IsQuikeQueryStaticPG
        {
            get { return isQuikeQueryStaticPG; }
            set { isQuikeQueryStaticPG = value; }
        }

        /// <summary>
        /// groupOrAddCode
        /// </summary>
        public string GroupOrAddCode
        {
            get { return groupOrAddCode; }
            set { groupOrAddCode = value; }
        }
        

        /// <summary>
        /// 获取当前单据的客户查询字符串值
        /// </summary>
        public string VipSearchValue
        {
            get { return vipSearchValue; }
            set { vipSearchValue = value; }
        }
        string vipSearchValue;
        #endregion
        private bool isDeleteVipRestoreDiscount = false;
        /// <summary>
        /// 是否是在删除客户时恢复折扣
        /// </summary>
        public bool IsDeleteVipRestoreDiscount
        {
            get { return this.isDeleteVipRestoreDiscount; }
            set { this.isDeleteVipRestoreDiscount = value; }
        }

        /// <summary>
        /// 单据参照
        /// </summary>
        public URefControl RefControl
        {
            get { return txtRefControl; }
            set { txtRefControl = value; }
        }

        /// <summary>
        /// ItemGridView
        /// </summary>
        public System.Windows.Forms.DataGridView ItemGridView
        {
            get { return objItemGridView; }
            set { objItemGridView = value; }
        }

        /// <summary>
        /// 单据明细文档节点
        /// </summary>
        public XmlElement XmlItemNode
        {
            get { return xmlNodeInfo; }
            set
            {
                // Assigning the layout also switches the table to the sale state and builds its
                // columns. Assigning it a second time on the same table would add the same column
                // names again, which the DataColumnCollection rejects.
                xmlNodeInfo = value;
                blSaleState = true;//  销售
                iniItemData();
            }
        }

        /// <summary>
        /// 初始化
        /// </summary>
        private void iniItemData()
        {
            // Builds one typed column for each child of the SingleItem element, named from its
            // MappingName attribute. It then adds a single empty row, so a freshly laid-out table
            // holds one blank line.
            DataColumn itemCol = new DataColumn();
            string strMAPPINGNAME = "";
            string strTYPE = "";
            XmlNodeList listColumn = xmlNodeInfo.SelectSingleNode("SingleItem").ChildNodes;
            foreach (XmlElement xmlElement in listColumn)
            {
                strMAPPINGNAME = xmlElement.GetAttribute("MappingName");
                strTYPE = xmlElement.GetAttribute("DataType");

                itemCol = new DataColumn();
                itemCol.ColumnName = strMAPPINGNAME;
                // Calls the private string overload below, not object.GetType, so the XML DataType
                // text chooses the column's CLR type.
                itemCol.DataType = GetType(strTYPE);
                Columns.Add(itemCol);
            }
            // NewRow fills each field with the column default, and Rows.Add appends it, so
            // Rows.Count is one right after setup.
            Rows.Add(NewRow());
        }

        /// <summary>
        /// 定义一个标识符额，以示应用赠品减金额方式{方式1，方式2}
        /// 方式1:所有选择赠品均采用当前称货物的第一个赠品
        /// 方式2:循环采用当前可选赠品
        /// </summary>
        public string fchrPreferentialQuomodoID;

        /// <summary>
        /// 获取对象类型
        /// </summary>
        /// <param name="strType">对象类型名称</param>
        /// <returns>对象类型</returns>
        private Type GetType(string strType)
        {
            // Matching is case-insensitive because of ToLower. Any name other than the five
            // listed, for example "decimal", falls back to string.
            Type objType = typeof(string);
            switch (strType.ToLower())
            {
                case "string":
                    objType = typeof(string);
                    break;
                case "double":
                    objType = typeof(double);
                    break;
                case "int":
                    objType = typeof(int);
                    break;
                case "datetime":
                    objType = typeof(DateTime);
                    break;
                case "bool":
                    objType = typeof(bool);
                    break;
                default:
                    break;
            }
            return objType;
        }

        /// <summary>
        /// 按下标索引进行数据行封装
        /// </summary>
        public ModelItem this[int index]
        {
            get
            {
                // Returns a bare ModelItem with no row and no table when the table is empty, so
                // callers must check ItemRow before using it.
                ModelItem objModelItem = new ModelItem();
                if (this.Rows.Count.Equals(0))
                {
                    return objModelItem;
                }
                else
                {
                    // An index equal to Count, or any negative index, is redirected to the row at
                    // position Count and skips the free-item maps. For example, with Count = 3,
                    // both this[3] and this[-1] wrap Rows[3].
                    if (index.Equals(Count) || index < 0)
                    {
                        objModelItem.RowIndex = Count;
                        objModelItem.ItemData = this;
                        objModelItem.ItemRow = this.Rows[Count];

                        return objModelItem;
                    }
                    else
                    {
                        // Only in-range rows get the two gift maps. Each map has ten entries,
                        // fbitfree1 to fbitfree10 and fchrfree1 to fchrfree10, so those twenty
                        // columns must exist in the layout or the row lookup throws.
                        objModelItem.ItemRow = this.Rows[index];
                        //=========单品多赠==============

                        Hashtable objIsFreeItem = new Hashtable();
                        // The boolean flags are stored as their ToString text ("True" or "False"),
                        // not as bool values, so readers of IsFreeItem compare strings.
                        for (int i = 1; i < 11; i++)
                        {
                            objIsFreeItem.Add("fbitfree" + i.ToString(), Tools.GetBoolColumnValue(Rows[index]["fbitfree" + i.ToString()]).ToString());
                        }
                        objModelItem.IsFreeItem = objIsFreeItem;

                        objIsFreeItem = new Hashtable();
                        for (int i = 1; i < 11; i++)
                        {
                            // The fchrfree values are copied as strings, with a DBNull field
                            // giving the empty string through ToString.
                            objIsFreeItem.Add(string.Format("fchrfree{0}", i.ToString()), this.Rows[index][string.Format("fchrfree{0}", i.ToString())].ToString());
                        }
                        objModelItem.FreeItem = objIsFreeItem;
                    }
                    objModelItem.ItemData = this;
                    objModelItem.RowIndex = index;
                    return objModelItem;
                }
            }
        }

        /// <summary>
        /// 按GUID进行数据行封装
        /// </summary>
        public ModelItem this[string strGUID]
        {
            get
            {
                // Scans the rows in order for the first one whose GUID text equals strGUID, with a
                // case-sensitive match. If no row matches, the same empty ModelItem as for an
                // empty table is returned.
                ModelItem objModelItem = new ModelItem();
                int intRow = -1;
                for (int i = 0; i < Rows.Count; i++)
                {
                    if (Rows[i]["GUID"].ToString().Equals(strGUID))
                    {
                        intRow = i;
                        break;
                    }
                }

                if (!intRow.Equals(-1))
                {
                    // Delegates to the integer indexer, so a found line also gets its free-item
                    // maps and its RowIndex.
                    objModelItem = this[intRow];
                }
                return objModelItem;
            }
        }

        /// <summary>
        /// 总数据计算
        /// </summary>
        public void DataTotals()
        {
            // Every total, including the promotion sell total, is zeroed first. This happens on
            // both paths, so neither path mixes in values from an earlier run.
            dbFactSellMoneyTotal = 0;
            dbQuantityTotal = 0;
            dbAccountReceivableTotal = 0;
            dbDiscountMoneyTotal = 0;
            dbSceneDiscountMoneyTotal = 0;
            dbCardTypeDisMoneyTotal = 0;
            dbSalesPromotionMoneyTotal = 0;
            dbEffaceMoneyTotal = 0;//折扣折
            dbPromotionFactSellMoneyTotal = 0;
            if (computeSumOutSide)
            {
                DataTotalsByCompute();
                return;
            }
            double dbOldMoney = 0;
            double dblMoneyTemp = 0;
            string strTemp = "";
            for (int i = 0; i < Count; i++)
            {
                // Deleted and detached rows are skipped, so lines removed but not yet accepted do
                // not count toward any total.
                if (Rows[i].RowState != DataRowState.Deleted && Rows[i].RowState != DataRowState.Detached)
                {
                    // A line counts as a promotion line when fchrPromotionID holds any text. This
                    // flag controls only how quantity is summed, not how the money is summed.
                    bool IsPromotion = Tools.GetStringColumnValue(Rows[i]["fchrPromotionID"]).Length > 0;//fchrPromotionID不为空
                    strTemp = Tools.GetStringColumnValue(Rows[i]["fchrPromotionPloyID"]).Trim();
                    // For the promotion sell total, lines with no promotion ploy add their
                    // receivable amount, and lines with a ploy add their flotMoney. For example, a
                    // plain line with receivable 8 and money 10 adds 8, while a ploy line with
                    // money 10 adds 10.
                    if (strTemp.Equals(""))
                    {
                        dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotAccountReceivable"]);
                        // Each value is rounded by formatting it with the system money format and
                        // parsing it back. The running total is rounded again after every
                        // addition, so rounding happens once per line and never only at the end.
                        dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                        dbPromotionFactSellMoneyTotal += dblMoneyTemp;
                        dbPromotionFactSellMoneyTotal = Tools.GetDblColumnValue(dbPromotionFactSellMoneyTotal.ToString(SysPara.FormatMoney()));
                    }
                    else
                    {
                        dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotMoney"]);
                        dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                        dbPromotionFactSellMoneyTotal += dblMoneyTemp;
                        dbPromotionFactSellMoneyTotal = Tools.GetDblColumnValue(dbPromotionFactSellMoneyTotal.ToString(SysPara.FormatMoney()));
                    }
                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotMoney"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbFactSellMoneyTotal += dblMoneyTemp;
                    dbFactSellMoneyTotal = Tools.GetDblColumnValue(dbFactSellMoneyTotal.ToString(SysPara.FormatMoney()));

                    // Only the closing row of a promotion group adds to the quantity, and it adds
                    // fintGroupCount. The other rows in the same group add 0, so a group of three
                    // lines with fintGroupCount 2 adds 2 in total.
                    if (IsPromotion)
                    {
                        if (Tools.GetBoolColumnValue(Rows[i]["fbitEndPromotion"]))
                        {//数量_赠品最后一行
                            if (IsSaleState)
                            {
                                // In the sale state the group count is added as is. In any other
                                // state it is negated, so a return document lowers the quantity
                                // total.
                                dblMoneyTemp = Tools.GetIntColumnValue(Rows[i]["fintGroupCount"]);
                            }
                            else
                            {
                                dblMoneyTemp = -Tools.GetIntColumnValue(Rows[i]["fintGroupCount"]);
                            }
                        }
                        else
                        {
                            dblMoneyTemp = 0;
                        }
                    }
                    else
                    {
                        // Ordinary lines add their own flotQuantity.
                        dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotQuantity"]);
                    }
                    // Quantities are rounded with the quantity format, not the money format, both
                    // per line and on the running total.
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatQuantity()));//计算临时变量
                    dbQuantityTotal += dblMoneyTemp;
                    dbQuantityTotal = Tools.GetDblColumnValue(dbQuantityTotal.ToString(SysPara.FormatQuantity()));

                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotAccountReceivable"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbAccountReceivableTotal += dblMoneyTemp;
                    dbAccountReceivableTotal = Tools.GetDblColumnValue(dbAccountReceivableTotal.ToString(SysPara.FormatMoney()));
                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotDiscount"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbDiscountMoneyTotal += dblMoneyTemp;
                    dbDiscountMoneyTotal = Tools.GetDblColumnValue(dbDiscountMoneyTotal.ToString(SysPara.FormatMoney()));


                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotLocaleDiscount"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbSceneDiscountMoneyTotal += dblMoneyTemp;
                    dbSceneDiscountMoneyTotal = Tools.GetDblColumnValue(dbSceneDiscountMoneyTotal.ToString(SysPara.FormatMoney()));


                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotCardTypeDisMoney"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbCardTypeDisMoneyTotal += dblMoneyTemp;
                    dbCardTypeDisMoneyTotal = Tools.GetDblColumnValue(dbCardTypeDisMoneyTotal.ToString(SysPara.FormatMoney()));



                    // The raw ploy amount is kept so that the part lost to rounding can be added
                    // back. If the money format keeps two decimals, a single line of 1.234 adds
                    // 1.23, the total is rounded, and then 0.004 is added, so the total ends at
                    // 1.234 and is not rounded again.
                    dbOldMoney = Tools.GetDblColumnValue(Rows[i]["flotPromotionPloyMoney"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dbOldMoney.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbSalesPromotionMoneyTotal += dblMoneyTemp;
                    dbSalesPromotionMoneyTotal = Tools.GetDblColumnValue(dbSalesPromotionMoneyTotal.ToString(SysPara.FormatMoney()));

                    dbSalesPromotionMoneyTotal += dbOldMoney - dblMoneyTemp;
                    dblMoneyTemp = Tools.GetDblColumnValue(Rows[i]["flotEffaceMoney"]);
                    dblMoneyTemp = Tools.GetDblColumnValue(dblMoneyTemp.ToString(SysPara.FormatMoney()));//计算临时变量
                    dbEffaceMoneyTotal += dblMoneyTemp;//折扣折
                    dbEffaceMoneyTotal = Tools.GetDblColumnValue(dbEffaceMoneyTotal.ToString(SysPara.FormatMoney()));
                }
            }
        }
        /// <summary>
        /// 通过DataTable的Compute方法进行总计算
        /// </summary>
        public void DataTotalsByCompute()
        {
            // Sums the four columns with DataTable.Compute over the table, with no filter
            // expression. Each sum goes through decimal and the money format, including the
            // quantity sum.
            QuantityTotal = Convert.ToDouble(Convert.ToDecimal(Compute("sum(flotquantity)", "")).ToString(SysPara.FormatMoney()));
            FactSellMoneyTotal = Convert.ToDouble(Convert.ToDecimal(Compute("sum(flotmoney)", "")).ToString(SysPara.FormatMoney()));
            DiscountMoneyTotal = Convert.ToDouble(Convert.ToDecimal(Compute("sum(flotdiscount)", "")).ToString(SysPara.FormatMoney()));
            AccountReceivableTotal = Convert.ToDouble(Convert.ToDecimal(Compute("sum(flotAccountReceivable)", "")).ToString(SysPara.FormatMoney()));
        }
        /// <summary>
        /// 折扣折
        /// </summary>
        public double EffaceMoneyTotal
        {
            get { return this.dbEffaceMoneyTotal; }
            set { this.dbEffaceMoneyTotal = value; }
        }

        /// <summary>
        /// 折扣折
        /// </summary>
        public double PromotionFactSellMoneyTotal
        {
            get { return this.dbPromotionFactSellMoneyTotal; }
            set { this.dbPromotionFactSellMoneyTotal = value; }
        }

        /// <summary>
        /// 原价合计
        /// </summary>
        public double FactSellMoneyTotal
        {
            get { return dbFactSellMoneyTotal; }
            set { dbFactSellMoneyTotal = value; }
        }

        /// <summary>
        /// 折扣折
        /// </summary>
        private double dbPromotionFactSellMoneyTotal = 0;

        /// <summary>
        /// 数量合计
        /// </summary>
        public double QuantityTotal
        {
            get { return dbQuantityTotal; }
            set { dbQuantityTotal = value; }
        }

        /// <summary>
        /// 应收合计
        /// </summary>
        public double AccountReceivableTotal
        {
            get { return dbAccountReceivableTotal; }
            set { dbAccountReceivableTotal = value; }
        }

        /// <summary>
        /// 折扣额合计
        /// </summary>
        public double DiscountMoneyTotal
        {
            get { return dbDiscountMoneyTotal; }
            set { dbDiscountMoneyTotal = value; }
        }

        /// <summary>
        /// 场景折扣额合计
        /// </summary>
        public double SceneDiscountMoneyTotal
        {
            get { return dbSceneDiscountMoneyTotal; }
            set { dbSceneDiscountMoneyTotal = value; }
        }

        /// <summary>
        /// 卡类折扣额合计
        /// </summary>
        public double CardTypeDisMoneyTotal
        {
            get { return dbCardTypeDisMoneyTotal; }
            set { dbCardTypeDisMoneyTotal = value; }
        }

        /// <summary>
        /// 促销折扣额合计
        /// </summary>
        public double SalesPromotionMoneyTotal
        {
            get { return dbSalesPromotionMoneyTotal; }
            set { dbSalesPromotionMoneyTotal = value; }
        }
        #region 赠品
        /// <summary>
        /// 赠品数量与单品数量的乘积最大值
        /// </summary>
        public int[] priceCounter;

        /// <summary>
        /// 可选择商品的数量（即包括赠品）
        /// </summary> 
        public int iPriceIndex = 0;

        /// <summary>
        /// 赠品数量
        /// </summary>
        public int iLargessCount = 0;

        /// <summary>
        /// 参数配置(即系统是否弹出窗体选择赠品块)
        /// </summary>
        private bool autoPopVipImport = true;

        /// <summary>
        /// 当前促销方案编码
        /// </summary>
        public string CurrentPromotionCode
        {
            get { return promotionCode; }
            set { promotionCode = value; }
        }

        /// <summary>
        /// 当前促销方案名称
        /// </summary>
        public string CurrentPromotionName
        {
            get { return promotionName; }
            set { promotionName = value; }
        }

        /// <summary>
        /// 全部（可选择的）
        /// </summary>
        [NonSerialized]
        public ArrayList priceArray;

        /// <summary>
        /// 全部（包括赠品）
        /// </summary>
        [NonSerialized]
        public ArrayList priceArrayWithLargess;

        /// <summary>
        /// 组数量
        /// </summary>
        public double ProGroupNum
        {
            get { return progroupnum; }
            set { progroupnum = value; }
        }

        public bool IsDynamic//动态组
        {
            get { return Isdynamic; }
            set { Isdynamic = value; }
        }

        /// <summary>
        /// 是否是挂单
        /// </summary>
        public bool isSupend = false;
        /// <summary>
        /// Per-table lookups for gifts that add money and gifts that do not. They are created with
        /// the instance and are not cleared anywhere in this class.
        /// </summary>
        private System.Collections.Hashtable hashLargessAddMoney = new System.Collections.Hashtable();
        private System.Collections.Hashtable hashLargessNoMoney = new System.Collections.Hashtable();
        /// <summary>
        /// 促销方案（相同组）由 促销方案价格（小于） -> 场景折扣 一直到 卡类折扣（大于等于）的所有
        /// </summary>
        public string strExpression = "<=";
        /// <summary>
        /// 促销方案Hashtable 每个促销方案对应的(促销方案，折扣，卡类折扣)的SQL语句，便于折扣和卡类折扣最后获取该SQL语句
        /// </summary>
        public Hashtable hashPromotionAndPriceArea = new Hashtable();
        /// <summary>
        /// 相应行号的计数器
        /// </summary>
        public Hashtable rowIndexCounter = new Hashtable();
        private System.Collections.Hashtable hashGiftTokenAddMoney = new System.Collections.Hashtable();
        private System.Collections.Hashtable hashGiftTokenNoMoney = new System.Collections.Hashtable();
        #endregion //赠品

        #region 创建数据行
        /// <summary>
        /// 在指定行创建数据
        /// </summary>
        public ModelItem InsertByRow(int intNum, DataRow objSRow, XmlNode xmlStructNode)
        {
            // Writes into the existing row at intNum; it does not create a row there. Rows[intNum]
            // must already exist, which is why a blank row is kept at the end of the table.
            DataRow objDRow;
            string strTemp = "";
            bool blnLine = false;

            // blnLine is true when the target is not at position Count and the table has rows.
            // When it is false, a new blank row is appended after filling so there is always a row
            // ready for the next insert.
            blnLine = (!Count.Equals(intNum)) && Count > 0;
            objDRow = Rows[intNum];
            foreach (XmlElement xmlElement in xmlStructNode.ChildNodes)
            {
                // Each child of the structure node pairs a grid column with a source field name
                // and a one- or two-letter type code. Fields the source table does not have are
                // skipped and keep their current values.
                string strColName = xmlElement.GetAttribute("网格列");
                string strName = xmlElement.GetAttribute("节点名称");
                string strType = xmlElement.GetAttribute("类型");

                if (objSRow.Table.Columns.Contains(strName))
                {
                    strTemp = Tools.GetStringColumnValue(objSRow[strName]);
                    strTemp = strTemp.Trim();

                    #region 数据类型判断
                    // Codes b, i and f write false or 0 for empty text. ui, ud and udt leave the
                    // target unchanged when the text is empty. d tries the raw string and writes
                    // DBNull if the assignment throws. Any other code stores the trimmed string.
                    // The Parse calls throw on text they cannot read.
                    switch (strType.ToLower())
                    {
                        case "b":
                            objDRow[strColName] = strTemp.Equals("") ? false : bool.Parse(strTemp);
                            break;
                        case "i":
                            objDRow[strColName] = strTemp.Equals("") ? 0 : int.Parse(strTemp);
                            break;
                        case "f":
                            objDRow[strColName] = strTemp.Equals("") ? 0 : double.Parse(strTemp);
                            break;
                        case "ui":
                            if (strTemp != string.Empty)
                                objDRow[strColName] = int.Parse(strTemp);
                            break;
                        case "ud":
                            if (strTemp != string.Empty)
                                objDRow[strColName] = double.Parse(strTemp);
                            break;
                        case "udt":
                            if (strTemp != string.Empty)
                                objDRow[strColName] = DateTime.Parse(strTemp);
                            break;
                        case "d":
                            try
                            {
                                objDRow[strColName] = strTemp;
                            }
                            catch
                            {
                                objDRow[strColName] = System.DBNull.Value;
                            }
                            break;
                        default:
                            objDRow[strColName] = strTemp;
                            break;
                    }
                    #endregion
                }
            }
            // The four flag columns are rewritten as display text, 是 for true and 否 for false. The
            // read goes through GetBoolColumnValue, so these columns must accept strings.
            if (Tools.GetBoolColumnValue(objDRow["PriceCanBeModify"])) objDRow["PriceCanBeModify"] = "是"; else objDRow["PriceCanBeModify"] = "否";//修改价格
            if (Tools.GetBoolColumnValue(objDRow["fbitDiscount"])) objDRow["fbitDiscount"] = "是"; else objDRow["fbitDiscount"] = "否";//参与折扣
            if (Tools.GetBoolColumnValue(objDRow["fbitVIP"])) objDRow["fbitVIP"] = "是"; else objDRow["fbitVIP"] = "否";//参与折扣
            if (Tools.GetBoolColumnValue(objDRow["fbitotc"])) objDRow["fbitotc"] = "是"; else objDRow["fbitotc"] = "否"; //允许OTC
            // A missing or zero promotion type is normalized to the integer 0.
            if (objDRow["ftinPromotionType"] == null || objDRow["ftinPromotionType"].ToString() == "0") objDRow["ftinPromotionType"] = 0;//促销商品类型（主商品、赠品等等）
            // Every insert gets a new GUID, and the same value becomes the detail ID. The GUID
            // indexer relies on this value to find the line later.
            objDRow["GUID"] = Guid.NewGuid();//GUID
            objDRow["fchrRetailVouchDetailID"] = objDRow["GUID"];
            if (objDRow["ftinpresenttype"] == null || objDRow["ftinpresenttype"].ToString() == "0") objDRow["ftinpresenttype"] = 0;//单品折扣类型（1.忽略成交价格2.应用当前价格）
            // Only for presell documents, when the presale and in-shop processing parameters are
            // on and the line's fintProcess is "1". In that case fchrProMode takes the ProMode
            // parameter, or the resource default when the parameter is empty.
            if ((this.PresellState == 1) && Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && objDRow.Table.Columns.Contains("fintProcess") && Tools.GetStringColumnValue(objDRow["fintProcess"]) == "1")
            {
                if (SysPara.GetString("ProMode") != null && (!(SysPara.GetString("ProMode").Equals(""))))
                {
                    objDRow["fchrProMode"] = SysPara.GetString("ProMode");
                }
                else
                {
                    objDRow["fchrProMode"] = UFIDA_Retail_Discount.RES_STR_INFO_0032;
                }
            }

            // The item kind is decided by independent checks, so a later match overrides an
            // earlier one. For example, a gift token with a serial number becomes WRITECARD, and a
            // stored card with a serial number becomes SAVINGWRITECARD. A serial-numbered line
            // that is neither becomes SERIALCOMMODITY, and a line with none of the flags stays 0.
            int intItemType = 0;
            if (Tools.GetBoolColumnValue(objDRow["fbitIsGiftToken"]) && Tools.GetBoolColumnValue(objDRow["fbitSerialNo"]))
            {
                intItemType = (int)CommodityKind.WRITECARD;
            }
            if (Tools.GetBoolColumnValue(objDRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objDRow["fbitSerialNo"]))
            {
                intItemType = (int)CommodityKind.RECORD_CARD;
            }
            if (Tools.GetBoolColumnValue(objDRow["fbitIsStoredCard"]) && !Tools.GetBoolColumnValue(objDRow["fbitSerialNo"]))
            {
                intItemType = (int)CommodityKind.SAVINGSCARD;
            }
            // If a row carries both the gift-token and stored-card flags, the stored-card checks
            // run later and win.
            if (Tools.GetBoolColumnValue(objDRow["fbitIsStoredCard"]) && Tools.GetBoolColumnValue(objDRow["fbitSerialNo"]))
            {
                intItemType = (int)CommodityKind.SAVINGWRITECARD;
            }
            if (Tools.GetBoolColumnValue(objDRow["fbitSerialNo"]) && !Tools.GetBoolColumnValue(objDRow["fbitIsGiftToken"]) && !Tools.GetBoolColumnValue(objDRow["fbitIsStoredCard"]))
            {
                intItemType = (int)CommodityKind.SERIALCOMMODITY;
            }

            objDRow["ftinItemType"] = intItemType;//商品类型

            //电商赠品
            if (Tools.GetDblColumnValue(objDRow["flotQuantity"]) == 0)
            {
                // Lines with zero quantity that are linked to an e-commerce order detail take
                // their money straight from the source row. The receivable is set equal to that
                // money.
                if ((Tools.GetStringColumnValue(objDRow["fchrECOrderDetailID"]).Length > 0) || (Tools.GetStringColumnValue(objDRow["fchrDRPECOrderDetailID"]).Length > 0))
                {
                    // For an e-commerce order return the amount is negated. For example, a source
                    // amount of 5 becomes -5 for both money and receivable.
                    if (CurReturnType == ReturnType.ECOrder)
                    {
                        objDRow["flotMoney"] = 0 - Tools.GetDblColumnValue(objSRow["flotMoney"]);
                        objDRow["flotAccountReceivable"] = objDRow["flotMoney"];
                    }
                    else
                    {
                        objDRow["flotMoney"] = objSRow["flotMoney"];
                        objDRow["flotAccountReceivable"] = objDRow["flotMoney"];
                    }
                }
            }
            // The blank row is appended only after the target row is filled, so Count grows by one
            // exactly when the insert landed at the end or in an empty table.
            if (!blnLine)
            {
                Rows.Add(NewRow());
            }
            // Passes whether the source row is an item group to IniModelItem, treating a missing
            // fbitIsItemGroup column as false.
            if (objSRow.Table.Columns.Contains("fbitIsItemGroup") && Tools.GetBoolColumnValue(objSRow["fbitIsItemGroup"]))
            {
                this.IniModelItem(intNum, true);
            }
            else
            {
                this.IniModelItem(intNum, false);
            }
            // The wrapper is taken after IniModelItem runs, so it reflects any changes that method
            // made to the row.
            ModelItem item = this[intNum];
            // Batch splitting runs only when AutoSpiltByBatch is on and the line already belongs
            // to a promotion group.
            if (SysPara.GetBoolean("AutoSpiltByBatch") && (!string.IsNullOrEmpty(item.PromotionGroupId)))
            {
                this.setItemBatchProductDate(item, false);
            }
           
            return item;
        }
        #endregion

        /// <summary>
        /// Static, so the return type is shared by every ItemData instance, not kept per document.
        /// </summary>
        static ReturnType curReturnType;

        private bool isShowSettleMessage = true;

        /// <summary>
        /// isShowSettleMessage
        /// </summary>
        public bool IsShowSettleMessage
        {
            get { return isShowSettleMessage; }
            set { isShowSettleMessage = value; }
        }

        //预售操作
        private int fintPresellState = 0;//0：销售，1：预售   

        /// <summary>
        /// Deposit amount for a presell document, starting at zero.
        /// </summary>
        private double flotPreselMoney = 0; //定金金额
        /// <summary>
        /// Static, shared across all instances, like the return type.
        /// </summary>
        private static string retailVouchID;
        #region 补单id 补单是否会触发获取当天打折信息
        private bool isRepairBill = false;
        #endregion
        /// <summary>
        /// Non-null starting value for the repair-bill date, used until a real date is assigned.
        /// </summary>
        private System.DateTime repairBillDate = Tools.GetDateTime("1978-11-11 11:11:11");

        /// <summary>
        /// 地区销售策略 交货地点
        /// </summary>
        private string fdtmPlanShipmentDate = "";
        /// <summary>
        /// 地区销售策略 备注
        /// </summary>
        private string fchrMemo = "";

        /// <summary>
        /// 预售单表头ID
        /// </summary>
        private string fchrPresellBillID = "";
        /// <summary>
        ///预售单表头编码
        /// </summary>
        private string fchrPresellCode = "";

        /// <summary>
        /// 计算礼品卡会员折扣，修改myItemData.IsGiftTokenVIPDiscount的地方同步到ItemDataErp.cs里
        /// 是否开启 礼品卡也可以享受会员折扣
        ///  0：不开启
        ///  1：开启
        ///  2：使用系统参数"GIFTTKNDISCOUNT"
        /// </summary>
        private int isGiftTokenVIPDiscount = -1;
        /// <summary>
        /// 计算储值卡会员折扣，修改myItemData.IsCardVIPDiscount的地方同步到ItemDataErp.cs里
        /// 是否开启 储值卡充值也可以享受会员折扣
        ///  0：不开启
        ///  1：开启
        ///  2：使用系统参数"CARDVIPDISCOUNT"
        /// </summary>
        private int isCardVIPDiscount = -1;
        /// <summary>
        ///门店ID
        /// </summary>
        private string strStoreDefineID = "";
        /// <summary>
        /// 门店编码
        /// </summary>
        private string strStoreCode = "";
        /// <summary>
        /// 门店名称 
        /// </summary>
        private string strStoreName = "";
    }
}
