/*
 * Holds one gift record of a promotion applied to a retail voucher: the required added money and
 * quantity, a fixed unit price, the accumulated count, the item-range SQL filters, and the
 * promotion, blueprint and scheme ids and names. SetDataValue fills it from a table row and looks
 * up the scheme's select-gift flag in the database. GetInsertSQL turns the record back into an
 * INSERT statement for RetailGiftTokenLargess. Several getters reshape stored values: quantities
 * are rounded through the quantity format, the description is cut to 40 characters, and the area
 * SQL is rewritten for the viewitemforsale view.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Text;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 赠品促销方案明细类
    /// </summary>
    public class ModelLargess
    {
        private double dbLargessAddMoney;						//赠品要求加金额
        private double dbLargessQuantity;						//赠品要求数量
        private double dbLargessUnitPrice;                      //赠品的固定价格
        /// <summary>
        /// Read from flotCount plus matching rows in SetDataValue; the LargessCount setter adds to
        /// it rather than replacing it.
        /// </summary>
        private double dbLargessCount;                          //在实际计算优惠时的总优惠数量
        /// <summary>
        /// Set to true by SetDataValue when the scheme's fbitSelectLargess flag reads true; nothing
        /// in this class sets it back to false.
        /// </summary>
        public Boolean IsSelectLargess;                         //判断选项

        // 存储赠出品的区域集合
        private DataTable dtLargessArea = new DataTable(); //赠品商品区域
        /// <summary>
        /// The default "1=1" is a predicate every row satisfies, so an unset range matches all
        /// items. GetInsertSQL saves this raw text, not the rewritten output of the LargessAreaSQL
        /// getter.
        /// </summary>
        private string strLargessAreaSQL = "1=1";                              //赠品商品区域SQL
        /// <summary>
        /// The default "1=5" is always false, so until a free range is set no item falls in it.
        /// </summary>
        private string strLargessFreeAreaSQL = "1=5";                          //赠品商品免费区域SQL

        // 保存赠出商品的编号
        private string strLargessID = "";                       //选赠品时的商品区域
        private string strLargessType = "";                     //赠品物品类型
        private string strLargessTag = "";                      //线上　线下模式

        //赠品标题
        private string strLargessTitle = "";                    //赠品标题

        private string fchrSalesPromotionID = "";                    //促销活动id
        private string fchrBluePrintID = "";                         //纸上优惠id
        private string fchrPreferentialQuomodoID = "";               //方案id
        private string fchrLargessAreaDescription = "";              //档次描述

        private string schrQuomodoName = "";							//优惠模式名称

        private string fchrBluePrintName = "";						//纸上优惠
        private string fchrSalesPromotionName = "";					//促销名称
        private string fchrSalesPromotionTitle = "";					//活动标题


        public ModelLargess() { }  // 构造函数

        /// <summary>
        /// 得到插入语句SQL
        /// </summary>
        /// <param name="fchrRetailVouchID">单据ID</param>
        /// <returns>返回插入语句SQL</returns>
        public string GetInsertSQL(string fchrRetailVouchID)
        {
            StringBuilder objStrBuilder = new StringBuilder();
            // Written into fintSalesPromotionType as a bare literal, so every insert records the
            // same type value.
            string fstrPromotionHeadCode = "1";
            //基本属性
            objStrBuilder.Append("INSERT INTO RetailGiftTokenLargess(fchrRetailGiftTokenLargessID,fchrRetailVouchID,flotAddMoney,flotQuantity,flotUnitPrice,");
            objStrBuilder.Append("flotCount,fstrAreaSQL,fstrFreeAreaSQL,");
            objStrBuilder.Append("fchrSalesPromotionID,fchrBluePrintID,fintSalesPromotionType,fchrLargessID,");
            objStrBuilder.Append("fchrPreferentialQuomodoID,fchrAreaDescription,fchrQuomodoName,");
            objStrBuilder.Append("fchrBluePrintName,fchrSalesPromotionName,fchrSalesPromotionTitle)VALUES(");
            // A new Guid per call becomes the record id, so building the statement twice gives two
            // distinct rows. Strings are quoted with embedded single quotes doubled, and numbers
            // go in through their default formatting; LargessQuantity comes through its rounding
            // getter.
            objStrBuilder.AppendFormat("'{0}','{1}',{2},{3},{4},", Guid.NewGuid().ToString(), EscapeSql(fchrRetailVouchID), LargessAddMoney, LargessQuantity, LargessUnitPrice);
            // The count comes from the raw field, while the quantity above goes through the
            // rounding getter.
            objStrBuilder.AppendFormat("{0},'{1}','{2}',", dbLargessCount.ToString(), strLargessAreaSQL.Replace("'", "''"), strLargessFreeAreaSQL.Replace("'", "''"));

            //扩展属性
            objStrBuilder.AppendFormat("'{0}','{1}',{2},'{3}',", EscapeSql(SalesPromotionID), EscapeSql(BluePrintID), fstrPromotionHeadCode, EscapeSql(LargessID));
            // LargessAreaDescription returns at most 40 characters plus "...", so a longer
            // description is saved cut short.
            objStrBuilder.AppendFormat("'{0}','{1}','{2}',", EscapeSql(PreferentialQuomodoID), LargessAreaDescription.Replace("'", "''"), QuomodoName.Replace("'", "''"));
            objStrBuilder.AppendFormat("'{0}','{1}','{2}');", BluePrintName.Replace("'", "''"), SalesPromotionName.Replace("'", "''"), SalesPromotionTitle.Replace("'", "''"));

            return objStrBuilder.ToString();
        }

        /// <summary>
        /// 转义SQL字符串中的单引号
        /// </summary>
        private static string EscapeSql(string value)
        {
            // Null becomes an empty string, and each ' becomes '', so it's becomes it''s, which
            // standard SQL reads as one quote inside a '...' literal.
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// 通过一行的DataRow值得到ModelLargess对应属性值
        /// </summary>
        /// <param name="objRow">一行DataRow值</param>
        public void SetDataValue(DataRow objRow)
        {
            // 读取价格表的信息
            dbLargessAddMoney = Tools.GetDblColumnValue(objRow["flotAddMoney"]);
            this.dbLargessQuantity = Tools.GetDblColumnValue(objRow["flotQuantity"]);
            this.dbLargessUnitPrice = Tools.GetDblColumnValue(objRow["flotUnitPrice"]);
            // The count is gathered across rows of the same table that share this row's
            // fchrLargessID, not from this row alone.
            this.dbLargessCount = this.SumLargessCount(objRow);

            strLargessAreaSQL = Tools.GetStringColumnValue(objRow["fstrAreaSQL"]);
            strLargessFreeAreaSQL = Tools.GetStringColumnValue(objRow["fstrFreeAreaSQL"]);
            this.SalesPromotionID = Tools.GetStringColumnValue(objRow["fchrSalesPromotionID"]);
            this.BluePrintID = Tools.GetStringColumnValue(objRow["fchrBluePrintID"]);
            this.PreferentialQuomodoID = Tools.GetStringColumnValue(objRow["fchrPreferentialQuomodoID"]);
            this.LargessAreaDescription = Tools.GetStringColumnValue(objRow["fchrAreaDescription"]);
            this.QuomodoName = Tools.GetStringColumnValue(objRow["fchrQuomodoName"]);
            this.PreferentialQuomodoID = Tools.GetStringColumnValue(objRow["fchrPreferentialQuomodoID"]);
            this.BluePrintName = Tools.GetStringColumnValue(objRow["fchrBluePrintName"]);
            this.SalesPromotionName = Tools.GetStringColumnValue(objRow["fchrSalesPromotionName"]);
            this.SalesPromotionTitle = Tools.GetStringColumnValue(objRow["fchrSalesPromotionTitle"]);
            this.LargessID = Tools.GetStringColumnValue(objRow["fchrLargessID"]);

            // After the row is read, one scalar query per call fetches fbitSelectLargess from the
            // PromotionPloyDetail row whose fchrPPDetailID equals this scheme id, with the id
            // quote-escaped.
            String sql = string.Format("SELECT ppd.fbitSelectLargess FROM PromotionPloyDetail ppd WHERE ppd.fchrPPDetailID='{0}'", EscapeSql(this.PreferentialQuomodoID));
            object objs = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sql);

            // Only a result that Convert.ToBoolean reads as true sets the flag; any other result
            // leaves IsSelectLargess as it was.
            if (Convert.ToBoolean(objs))
            {
                this.IsSelectLargess = true;
            }
        }

        /// <summary>
        /// 按同一赠品编号的其他记录累计赠品数量
        /// </summary>
        private double SumLargessCount(DataRow dr)
        {
            // Starts from this row's own flotCount, then walks every row of the owning table and
            // picks rows with a different record id but the same fchrLargessID; the id test skips
            // the row itself.
            double lbLargessCount = Tools.GetDblColumnValue(dr["flotCount"]);

            foreach (DataRow tmpDataRow in dr.Table.Rows)
            {
                if (tmpDataRow["fchrRetailGiftTokenLargessID"].ToString() != dr["fchrRetailGiftTokenLargessID"].ToString() &&
                    tmpDataRow["fchrLargessID"].ToString() == dr["fchrLargessID"].ToString()
                    )
                {
                    lbLargessCount += Tools.GetDblColumnValue(dr["flotCount"]);
                }
            }

            return lbLargessCount;
        }

        #region 公有属性
        /// <summary>
        /// 前台显示标题
        /// </summary>
        public string SalesPromotionTitle
        {
            get { return fchrSalesPromotionTitle; }
            set { fchrSalesPromotionTitle = value; }
        }

        /// <summary>
        /// 促销名称
        /// </summary>
        public string SalesPromotionName
        {
            get { return fchrSalesPromotionName; }
            set { fchrSalesPromotionName = value; }
        }

        /// <summary>
        /// 纸上优惠名称
        /// </summary>
        public string BluePrintName
        {
            get { return fchrBluePrintName; }
            set { fchrBluePrintName = value; }
        }

        /// <summary>
        /// 优惠模式名称
        /// </summary>
        public string QuomodoName
        {
            get { return schrQuomodoName; }
            set { schrQuomodoName = value; }
        }

        /// <summary>
        /// 档次描述
        /// </summary>
        public string LargessAreaDescription
        {
            get
            {
                string strValue;

                //档次描述限制在４０个字符
                if (fchrLargessAreaDescription.Length > 40)
                {
                    // Example: a 45-character description comes back as its first 40 characters
                    // followed by "...", 43 characters in all; descriptions of 40 or fewer
                    // characters are returned as stored.
                    strValue = string.Format("{0}...", fchrLargessAreaDescription.Substring(0, 40));
                }
                else
                {
                    strValue = fchrLargessAreaDescription;
                }

                return strValue;
            }
            set { fchrLargessAreaDescription = value; }
        }

        /// <summary>
        /// 纸上优惠ID
        /// </summary>
        public string BluePrintID
        {
            get { return fchrBluePrintID; }
            set { fchrBluePrintID = value; }
        }

        /// <summary>
        /// 促销活动ＩＤ
        /// </summary>
        public string SalesPromotionID
        {
            get { return fchrSalesPromotionID; }
            set { fchrSalesPromotionID = value; }
        }

        /// <summary>
        /// 优惠方案ＩＤ
        /// </summary>
        public string PreferentialQuomodoID
        {
            get { return fchrPreferentialQuomodoID; }
            set { fchrPreferentialQuomodoID = value; }
        }

        /// <summary>
        /// 赠品标题
        /// </summary>
        public string LargessTitle
        {
            get { return strLargessTitle; }
            set { strLargessTitle = value; }
        }

        /// <summary>
        /// 登记方式
        /// </summary>
        public string LargessTag
        {
            get { return strLargessTag; }
            set { strLargessTag = value; }
        }

        /// <summary>
        /// 赠品物品类型
        /// </summary>
        public string LargessType
        {
            get { return strLargessType; }
            set { strLargessType = value; }
        }

        /// <summary>
        /// 要求加金额
        /// </summary>
        public double LargessAddMoney
        {
            get { return dbLargessAddMoney; }
            set { dbLargessAddMoney = value; }
        }

        /// <summary>
        /// 要求数量
        /// </summary>
        public double LargessQuantity
        {
            // The getter and the setter both round-trip the value through the SysPara quantity
            // format string and back, so it is held and returned at that format's precision; with
            // a two-decimal format, 1.236 becomes 1.24.
            get { return Tools.GetDblColumnValue(dbLargessQuantity.ToString(SysPara.FormatQuantity())); }
            set { dbLargessQuantity = Tools.GetDblColumnValue(value.ToString(SysPara.FormatQuantity())); }
        }

        /// <summary>
        /// 商品范围ＳＱＬ语句
        /// </summary>
        public string LargessAreaSQL
        {
            get
            {
                //把分析的SQL语句中的商品表替换为物品页面视图

                string strTempAreaSQL = strLargessAreaSQL.ToUpper();
                // The whole stored filter is uppercased first, literals included, so the uppercase
                // column names can be matched and replaced with viewitemforsale-qualified ones.
                // Example: fchrItemCode='a1' becomes (viewitemforsale.fchrItemCode='A1') and
                // (viewitemforsale.ftinItemModel > 0).
                strTempAreaSQL = strTempAreaSQL.Replace("fchrItemType".ToUpper(), "viewitemforsale.fchrItemType");
                strTempAreaSQL = strTempAreaSQL.Replace("fchrItemCode".ToUpper(), "viewitemforsale.fchrItemCode");
                strTempAreaSQL = strTempAreaSQL.Replace("flotQuotePrice".ToUpper(), "viewitemforsale.flotQuotePrice");

                //季节，年份　以及　特卖属性

                strTempAreaSQL = strTempAreaSQL.Replace("fchrQuarter".ToUpper(), "viewitemforsale.fchrQuarter");
                strTempAreaSQL = strTempAreaSQL.Replace("fchrYear".ToUpper(), "viewitemforsale.fchrYear");
                strTempAreaSQL = strTempAreaSQL.Replace("fbitSpecial".ToUpper(), "viewitemforsale.fbitSpecial");

                // The ftinItemModel > 0 condition is always added, so even the default 1=1 range
                // only matches view rows with a positive item model.
                strTempAreaSQL = string.Format("({0}) and (viewitemforsale.ftinItemModel > 0)", strTempAreaSQL);

                return strTempAreaSQL;
            }
            // The setter stores the text as given; only the getter applies the rewrite.
            set { strLargessAreaSQL = value; }
        }

        /// <summary>
        /// 赠品商品免费区域
        /// </summary>
        public string LargessFreeAreaSQL
        {
            get { return strLargessFreeAreaSQL; }
            set { strLargessFreeAreaSQL = value; }
        }

        /// <summary>
        /// 赠品商品区域
        /// </summary>
        public DataTable LargessArea
        {
            get { return dtLargessArea; }
            set { dtLargessArea = value; }
        }

        /// <summary>
        /// 赠出商品的编号
        /// </summary>
        public string LargessID
        {
            get { return strLargessID; }
            set { strLargessID = value; }
        }

        public double LargessUnitPrice
        {
            set { this.dbLargessUnitPrice = value; }
            get { return this.dbLargessUnitPrice; }
        }

        public double LargessCount
        {
            // The setter adds to the current count instead of replacing it, and both the incoming
            // value and the new total are rounded through the quantity format. Example: a count of
            // 2 plus an assigned 1.5 gives 3.5 when the format keeps one decimal.
            set { this.dbLargessCount += Tools.GetDblColumnValue(value.ToString(SysPara.FormatQuantity())); this.dbLargessCount = Tools.GetDblColumnValue(this.dbLargessCount.ToString(SysPara.FormatQuantity())); ; }
            get { return Tools.GetDblColumnValue(this.dbLargessCount.ToString(SysPara.FormatQuantity())); }
        }

        #endregion
    }
}
