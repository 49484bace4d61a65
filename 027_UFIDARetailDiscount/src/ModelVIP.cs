/*
 * Wraps a single sales-line DataRow so VIP-related columns can be read and written as typed
 * properties, and works out the unit price a VIP card holder pays. ItemRow must be set before any
 * property is used, and VIPUnitPrice also needs ItemData. VIPUnitPrice starts from the rounded
 * quote price, looks up the card type's discount mode in the vipcardtype table, and then either
 * takes a class-based price from the row or applies the card's percentage rate.
 */
using System;
using System.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    public class ModelVIP
    {
        /// <summary>
        /// Defaults to false, and then the price-class branch of VIPUnitPrice uses flotPrice as it
        /// stands; only when true, and the quote price is not flagged as changed, is the price
        /// looked up again by price class.
        /// </summary>
        public bool needRefreshPrice;
        DataRow objItemRow;
        ItemData objItemData;
        /// <summary>
        /// 判断是否修改过零售价
        /// </summary>
        public bool isChangeQuotePrice
        {
            get
            {
                // True only when the table has the QuetoPriceChanged column and this row holds
                // "0"; ModifyUnitPrice adds that column and writes 0 after a manual price change,
                // so rows it never touched give false.
                if(objItemRow.Table.Columns.Contains("QuetoPriceChanged")&&(objItemRow["QuetoPriceChanged"].ToString()=="0"))
                return true;
                return false;
            }
        }
        public DataRow ItemRow
        {
            get { return objItemRow; }
            set { objItemRow = value; }
        }
        public ItemData ItemData
        {
            get { return objItemData; }
            set { objItemData = value; }
        }
        public bool IsVIP
        {
            // ModifyUnitPrice refuses a manual price change while this flag is set.
            get { return Tools.GetBoolColumnValue( objItemRow["fbitIsVIP"]); }
            set { objItemRow["fbitIsVIP"] = value; }
        }
        /// <summary>
        /// 获取vip折扣率
        /// </summary>
        public double VipDiscountRate
        {
            get { return Tools.GetDblColumnValue(objItemRow["flotVipDiscountRate"]); }
            set { objItemRow["flotVipDiscountRate"] = value; }
        }
        //vip折扣金额
        public double VipDiscountMoney
        {
            get { return Tools.GetDblColumnValue(objItemRow["flotVipDiscountMoney"]); }
            set { objItemRow["flotVipDiscountMoney"] = value; }
        }
        //会员卡号码
        public string VIPCode
        {
            get { return Tools.GetStringColumnValue(objItemRow["fintVipCardCode"]); }
            set { objItemRow["fintVipCardCode"] = value; }
        }
        //是否允许用会员卡
        public bool IsCanBeVIP
        {
            get
            {
                // Only the exact text 是 counts as allowed, so empty or any other value gives
                // false; the setter writes back only 是 or 否.
                string blnIsVip = Tools.GetStringColumnValue(objItemRow["fbitVIP"]);
                bool isVip = false;
                if (blnIsVip.Equals("是"))
                {
                    isVip = true;
                }
                return isVip;
            }
            set
            {
                string blnIsVip = "否";
                if (value)
                {
                    blnIsVip = "是";
                }
                objItemRow["fbitVIP"]= blnIsVip;
            }
        }
        /// <summary>
        /// 零售价
        /// </summary>
        public double QuotePrice
        {
            // The stored value is formatted with the system price format and parsed back, so it
            // comes out rounded; with a two-decimal format, 12.3456 is read as 12.35. The setter
            // rounds the same way before storing.
            get { return Tools.GetDblColumnValue(Tools.GetDblColumnValue(objItemRow["flotQuotePrice"]).ToString(SysPara.FormatPrice())); }
            set { objItemRow["flotQuotePrice"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice())); }
        }
        /// <summary>
        /// 真实vip等级id
        /// </summary>
        public string VipDiscountLevelID
        {
            get { return Tools.GetStringColumnValue(objItemRow["fchrVipCardTypeID"]); }
            set { objItemRow["fchrVipCardTypeID"] = value; }
        }

        /// <summary>
        /// VIP价格
        /// </summary>
        public double VIPUnitPrice
        {
            get
            {
                // This quote price is what the getter returns whenever no VIP rule applies,
                // including when the card type query returns no rows.
                double vipPrice = QuotePrice;

                if (!IsCanBeVIP)
                { return vipPrice; }
                // The lookup runs only with a card type ID and with both ItemData switches
                // nonzero; otherwise the quote price stands.
                if (!string.IsNullOrEmpty(VipDiscountLevelID) && objItemData.IsGiftTokenVIPDiscount != 0 && objItemData.IsCardVIPDiscount != 0)
                {
                    // Single quotes in the ID are doubled so that the value stays inside the SQL
                    // string literal.
                    string sql = string.Format("SELECT fintDiscountModle,fintVipPriceClass FROM vipcardtype WHERE fchrVipCardTypeID='{0}'", VipDiscountLevelID.Replace("'", "''"));
                    DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sql);
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        DataRow tmpRow = dt.Rows[0];
                        // Mode 2 prices by price class from the row's flotPrice; any other mode
                        // applies a percentage rate to the quote price.
                        if (Tools.GetIntColumnValue(tmpRow["fintDiscountModle"]) == 2)
                        {
                            if (needRefreshPrice)
                            {
                                if (!isChangeQuotePrice)//未修改零售价
                                {
                                    int vipPriceClass = Tools.GetIntColumnValue(tmpRow["fintVipPriceClass"]);
                                    //如果调价单和价格修订单中都有该品置为传进来的信息
                                    bool findVipPrice = DiscountData.GetVipPriceFromAdjust(objItemRow, vipPriceClass);
                                    //如果调价单中不存在,判断是否在价格修订单当中
                                    if (!findVipPrice)
                                    {
                                        findVipPrice = DiscountData.GetVipPriceFromItem(objItemRow, vipPriceClass);

                                    }
                                    if (findVipPrice)
                                    {
                                        // flotPrice is read from the row only after the lookups
                                        // have run, then rounded with the price format.
                                        double tmpPrice = Tools.GetDblColumnValue(objItemRow["flotPrice"]);
                                        vipPrice = Tools.GetDblColumnValue(tmpPrice.ToString(SysPara.FormatPrice()));
                                    }
                                }
                                else
                                {
                                    // When the price was changed by hand, the row's own flotPrice
                                    // is kept instead of being looked up again.
                                    vipPrice = Tools.GetDblColumnValue(Tools.GetDblColumnValue(objItemRow["flotPrice"]).ToString(SysPara.FormatPrice()));
                                }
                            }
                            else
                            {
                                vipPrice = Tools.GetDblColumnValue(Tools.GetDblColumnValue(objItemRow["flotPrice"]).ToString(SysPara.FormatPrice()));
                            }
                        }
                        else
                        {
                            double vipDiscount = DiscountData.GetVipDiscountRate(VipDiscountLevelID, objItemRow);
                            // The rate is a percentage, so a rate of 85 on a quote price of 20.00
                            // gives 17.00.
                            vipPrice = vipDiscount * QuotePrice / 100;
                        }
                    }
                }
                return vipPrice;
            }
        }
    }
}
