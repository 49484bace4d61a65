/*
 * Holds one gift-voucher award earned by a promotion and moves it to and from the
 * RetailGiftTokenLargess table. GetInsertSQL writes the current values as an INSERT statement, and
 * SetDataValue loads them back from a row with the same column names. Quantity and occurrence
 * count are rounded through SysPara.FormatQuantity on every read and write. The count setter adds
 * to the stored count instead of replacing it. The item-area SQL is stored as entered and is only
 * rewritten for the item view when read through GiftTokenAreaSQL.
 */
using System;
using System.Text;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.Discount
{
    public class ModelGiftToken
    {
        double dbGiftTokenAddMoney = 0;//累进金额 指每一次符合优惠条件所加的金额，例如2008年11月统一促销活动该参数为110元
        double dbGiftTokenQuantity = 0;// 赠券数量
        double dbGiftTokenUnitPrice = 0;//赠券单价
        double dbGiftTokenCount = 0;//优惠组合发生次数
        DataTable dtGiftTokenArea = new DataTable();//小票区域
        /// <summary>
        /// As SQL conditions, the default 1=1 matches every row and the default 1=5 matches none,
        /// so a token whose areas are never set covers all items and frees none.
        /// </summary>
        string strGiftTokenAreaSQL = "1=1";//商品的赠券区域SQL串
        string strGiftTokenFreeAreaSQL = "1=5";//商品不能赠送任何东西的区域SQL串
        string strGiftTokenID = "";//赠券ID
        string strGiftTokenType = "";// 赠券类型
        string strGiftTokenTag = "";//赠券标识
        string strGiftTokenTitle = "";//赠券名称
        string fchrSalesPromotionID = "";//所属促销活动ID;
        string fchrBluePrintID = "";//所属促销方案ID;
        string fchrPreferentialQuomodoID = "";//所属优惠方式ID;
        string fchrGiftTokenAreaDescription = "";//小票区域描述
        string schrQuomodoName = "";//优惠方式
        string fchrBluePrintName = "";//促销方案
        string fchrSalesPromotionName = "";//促销活动名称
        string fchrSalesPromotionTitle = "";//促销活动标题

        public ModelGiftToken()
        {

        }

        /// <summary>
        /// Turns null into an empty string and doubles each single quote so the value fits inside a
        /// quoted SQL literal; for example a'b becomes a''b.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? "" : value.Replace("'", "''");
        }

        /// <summary>
        /// Each call creates a new GUID key, so two calls yield two statements for two distinct
        /// rows. Numbers are written by AppendFormat using the current culture's number format.
        /// </summary>
        public string GetInsertSQL(string fchrRetailVouchID)
        {
            StringBuilder sbSql = new StringBuilder();
            //插入固定的字段
            int fintSalesPromotionType = 0;//促销类型
            sbSql.Append("INSERT INTO RetailGiftTokenLargess(fchrRetailGiftTokenLargessID,fchrRetailVouchID,flotAddMoney,flotQuantity,flotUnitPrice,");
            sbSql.Append("flotCount,fstrAreaSQL,fstrFreeAreaSQL,");
            sbSql.Append("fchrSalesPromotionID,fchrBluePrintID,fintSalesPromotionType,fchrLargessID,");
            sbSql.Append("fchrPreferentialQuomodoID,fchrAreaDescription,fchrQuomodoName,");
            sbSql.Append("fchrBluePrintName,fchrSalesPromotionName,fchrSalesPromotionTitle)VALUES(");

            sbSql.AppendFormat("'{0}','{1}',{2},{3},{4},", Guid.NewGuid().ToString(), SqlText(fchrRetailVouchID), GiftTokenAddMoney, GiftTokenQuantity, GiftTokenUnitPrice);
            // This uses the stored area SQL field, not the GiftTokenAreaSQL property, so the saved
            // text has no view prefixes and no item-model clause.
            sbSql.AppendFormat("{0},'{1}','{2}',", dbGiftTokenCount, strGiftTokenAreaSQL.Replace("'", "''"), strGiftTokenFreeAreaSQL.Replace("'", "''"));
            sbSql.AppendFormat("'{0}','{1}',{2},'{3}',", SqlText(this.SalesPromotionID), SqlText(this.BluePrintID), fintSalesPromotionType, SqlText(strGiftTokenID));
            // The area description is read through its property, so at most 40 characters plus
            // "..." are stored.
            sbSql.AppendFormat("'{0}','{1}','{2}',", SqlText(this.PreferentialQuomodoID), this.GiftTokenAreaDescription.Replace("'", "''"), this.QuomodoName.Replace("'", "''"));
            sbSql.AppendFormat("'{0}','{1}','{2}');", this.BluePrintName.Replace("'", "''"), this.SalesPromotionName.Replace("'", "''"), this.SalesPromotionTitle.Replace("'", "''"));
            return sbSql.ToString();
        }

        /// <summary>
        /// Reads back the columns GetInsertSQL writes. The count is assigned to the field directly,
        /// so it replaces the current count instead of adding to it as the GiftTokenCount setter
        /// would. Quantity passes through its rounding setter, while the add amount and unit price
        /// are stored as read.
        /// </summary>
        public void SetDataValue(DataRow objRow)
        {
            this.GiftTokenAddMoney = Tools.GetDblColumnValue(objRow["flotAddMoney"]);
            this.GiftTokenQuantity = Tools.GetDblColumnValue(objRow["flotQuantity"]);
            this.GiftTokenUnitPrice = Tools.GetDblColumnValue(objRow["flotUnitPrice"]);
            this.dbGiftTokenCount = Tools.GetDblColumnValue(objRow["flotCount"]);
            this.strGiftTokenAreaSQL = Tools.GetStringColumnValue(objRow["fstrAreaSQL"]);
            this.strGiftTokenFreeAreaSQL = Tools.GetStringColumnValue(objRow["fstrFreeAreaSQL"]);
            this.SalesPromotionID = Tools.GetStringColumnValue(objRow["fchrSalesPromotionID"]);
            this.BluePrintID = Tools.GetStringColumnValue(objRow["fchrBluePrintID"]);
            this.PreferentialQuomodoID = Tools.GetStringColumnValue(objRow["fchrPreferentialQuomodoID"]);
            this.GiftTokenAreaDescription = Tools.GetStringColumnValue(objRow["fchrAreaDescription"]);
            this.QuomodoName = Tools.GetStringColumnValue(objRow["fchrQuomodoName"]);
            this.PreferentialQuomodoID = Tools.GetStringColumnValue(objRow["fchrPreferentialQuomodoID"]);
            this.BluePrintName = Tools.GetStringColumnValue(objRow["fchrBluePrintName"]);
            this.SalesPromotionName = Tools.GetStringColumnValue(objRow["fchrSalesPromotionName"]);
            this.SalesPromotionTitle = Tools.GetStringColumnValue(objRow["fchrSalesPromotionTitle"]);
            this.GiftTokenID = Tools.GetStringColumnValue(objRow["fchrLargessID"]);

        }

        #region 属性

        public string SalesPromotionTitle
        {
            get { return fchrSalesPromotionTitle; }
            set { fchrSalesPromotionTitle = value; }
        }

        public string SalesPromotionName
        {
            get { return fchrSalesPromotionName; }
            set { fchrSalesPromotionName = value; }
        }

        public string BluePrintName
        {
            get { return fchrBluePrintName; }
            set { fchrBluePrintName = value; }
        }

        public string QuomodoName
        {
            get { return schrQuomodoName; }
            set { schrQuomodoName = value; }
        }

        public string GiftTokenAreaDescription
        {
            get 
            {
                string strReturnValue = "";
                // Example: a 45-character description reads back as its first 40 characters
                // followed by "..."; 40 characters or fewer come back unchanged.
                if (fchrGiftTokenAreaDescription.Length > 40)
                {
                    strReturnValue = string.Format("{0}...", fchrGiftTokenAreaDescription.Substring(0, 40));
                }
                else
                {
                    strReturnValue = fchrGiftTokenAreaDescription;
                }
                return strReturnValue;
            }
            set { fchrGiftTokenAreaDescription = value; }
        }

        public string BluePrintID
        {
            get { return fchrBluePrintID; }
            set { fchrBluePrintID = value; }
        }

        public string SalesPromotionID
        {
            get { return fchrSalesPromotionID; }
            set { fchrSalesPromotionID = value; }
        }

        public string PreferentialQuomodoID
        {
            get { return fchrPreferentialQuomodoID; }
            set { fchrPreferentialQuomodoID = value; }
        }

        /// <summary>
        /// 赠券名称
        /// </summary>
        public string GiftTokenTitle
        {
            get { return strGiftTokenTitle; }
            set { strGiftTokenTitle = value; }
        }

        /// <summary>
        /// 赠券标识
        /// </summary>
        public string GiftTokenTag
        {
            get { return strGiftTokenTag; }
            set { strGiftTokenTag = value; }
        }

        /// <summary>
        /// 赠券类型
        /// </summary>
        public string GiftTokenType
        {
            get { return strGiftTokenType; }
            set { strGiftTokenType = value; }
        }

        /// <summary>
        /// 累计金额
        /// </summary>
        public double GiftTokenAddMoney
        {
            get { return dbGiftTokenAddMoney; }
            set { dbGiftTokenAddMoney = value; }
        }

        /// <summary>
        /// 赠券数量
        /// </summary>
        public double GiftTokenQuantity
        {
            // Formatting with SysPara.FormatQuantity and parsing the text back rounds the value to
            // that format's precision, on both get and set.
            get { return Tools.GetDblColumnValue(dbGiftTokenQuantity.ToString(SysPara.FormatQuantity())); }
            set { dbGiftTokenQuantity = Tools.GetDblColumnValue(value.ToString(SysPara.FormatQuantity())); }
        }

        /// <summary>
        /// 商品的赠券区域SQL串
        /// </summary>
        public string GiftTokenAreaSQL
        {
            get
            {
                // The whole condition is upper-cased so column names can be matched in upper case,
                // and quoted literals are upper-cased too. Example: fchrItemType='a' becomes
                // (viewitemforsale.fchrItemType='A') and (viewitemforsale.ftinItemModel>0).
                string strNewSQL = strGiftTokenAreaSQL.ToUpper();

                // The replacement text is mixed case, so later Replace calls that look for
                // upper-case names do not match text inserted by earlier ones.
                strNewSQL = strNewSQL.Replace("fchrItemType".ToUpper(), "viewitemforsale.fchrItemType");
                strNewSQL = strNewSQL.Replace("fchrItemCode".ToUpper(), "viewitemforsale.fchrItemCode");
                strNewSQL = strNewSQL.Replace("flotQuotePrice".ToUpper(), "viewitemforsale.flotQuotePrice");
                strNewSQL = strNewSQL.Replace("fchrQuarter".ToUpper(), "viewitemforsale.fchrQuarter");
                strNewSQL = strNewSQL.Replace("fchrYear".ToUpper(), "viewitemforsale.fchrYear");
                strNewSQL = strNewSQL.Replace("fbitSpecial".ToUpper(), "viewitemforsale.fbitSpecial");

                strNewSQL = string.Format("({0}) and (viewitemforsale.ftinItemModel>0)", strNewSQL);//是赠券商品
                return strNewSQL;
            }
            set { strGiftTokenAreaSQL = value; }
        }

        /// <summary>
        /// 商品不能赠送任何东西的区域SQL串
        /// </summary>
        public string GiftTokenFreeAreaSQL
        {
            get { return strGiftTokenFreeAreaSQL; }
            set { strGiftTokenFreeAreaSQL = value; }
        }

        /// <summary>
        /// 小票区域
        /// </summary>
        public DataTable GiftTokenArea
        {
            get { return dtGiftTokenArea; }
            set { dtGiftTokenArea = value; }
        }

        /// <summary>
        /// 赠券ID
        /// </summary>
        public string GiftTokenID
        {
            get { return strGiftTokenID; }
            set { strGiftTokenID = value; }
        }

        /// <summary>
        /// 赠券单价
        /// </summary>
        public double GiftTokenUnitPrice
        {
            get { return dbGiftTokenUnitPrice; }
            set { dbGiftTokenUnitPrice = value; }
        }

        /// <summary>
        /// 优惠组合每次发生次数
        /// </summary>
        public double GiftTokenCount
        {
            get { return Tools.GetDblColumnValue(dbGiftTokenCount.ToString(SysPara.FormatQuantity())); }
            set
            {
                // Each assignment adds to the stored count and then rounds the sum; example: with
                // a stored count of 1, setting 2 leaves 3, and reading returns 3.
                dbGiftTokenCount += Tools.GetDblColumnValue(value.ToString(SysPara.FormatQuantity()));
                dbGiftTokenCount = Tools.GetDblColumnValue(dbGiftTokenCount.ToString(SysPara.FormatQuantity()));
            }
        }
        #endregion
    }
}
