/*
 * Wraps one sale-line DataRow so that discount and pricing code can read and write its columns as
 * typed properties. Nearly every property is a one-line pass-through: on read it converts the cell
 * with a Tools helper, and on write it assigns the raw value. ItemRow must be assigned before any
 * column-backed member is used, because objItemRow starts out null. Setting ItemRow or ItemData
 * also gives the same object to the held ModelVIP, so the VIP logic works on the same row and item
 * data. Several flags are derived, not stored: return and reference status come from the sign of
 * flotQuantity and the detail-ID columns, gift status comes from ftinPresentType, and the approval
 * label comes from fbitSpecial. DiscountTagFormat and DiscountTypeFormat build new tag strings but
 * do not store them.
 */
using System;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using System.Data;
using System.Collections;
using System.Windows.Forms;
using System.Data.SqlClient;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// Most state lives in the wrapped DataRow, not in this object. Any other holder of the same
    /// row therefore sees writes made through these properties, and the reverse is also true.
    /// </summary>
    public class ModelItem
    {
        private double referQuantity;
        /// <summary>
        /// Row position kept on the object, not in the DataRow. RowIndex reads and writes only this
        /// field, so it is not saved with the row.
        /// </summary>
        private int intRowIndex;
        /// <summary>
        /// Backing row for nearly every property. It is null until ItemRow is set. Every column a
        /// property names must exist in the row's table, because the DataRow indexer throws
        /// ArgumentException for an unknown column name.
        /// </summary>
        private DataRow objItemRow;
        public ModelRetailVouch modelRetailVouch;
        private int iType;
        /// <summary>
        /// Held only in memory, so it travels with this object and not with the DataRow. A fresh
        /// ModelItem over the same row starts at false.
        /// </summary>
        private bool isAddToCounter = false;//是否已经加入收银台

        #region 折扣折让 2010-08-12
        /// <summary>
        /// 商品数据
        /// </summary>
        private ItemData objItemData = new ItemData();
        /// <summary>
        /// 会员
        /// </summary>
        private ModelVIP objModelVIP = new ModelVIP();
        /// <summary>
        /// 是否赠送
        /// </summary>
        private Hashtable fbitfree = new Hashtable();
        /// <summary>
        /// 赠送商品
        /// </summary>
        private Hashtable fchrfree = new Hashtable();

        /// <summary>
        /// 录入方式
        /// </summary>
        public string KeyIn
        {
            // Column-backed getters like this one convert the cell through a Tools helper. Setters
            // assign the value straight into the cell without conversion.
            get
            {
                return Tools.GetStringColumnValue(objItemRow["flotKeyIn"]);
            }
            set
            {
                objItemRow["flotKeyIn"] = value;
            }
        }
        /// <summary>
        /// 商品数据行
        /// </summary>
        public DataRow ItemRow
        {
            get
            {
                return objItemRow;
            }
            set
            {
                objItemRow = value;
                // The held ModelVIP gets the same row so its calculations read and write the same
                // cells. A ModelVIP assigned later through the ModelVIP property does not get this
                // row unless ItemRow is set again.
                objModelVIP.ItemRow = value;
            }
        }
        /// <summary>
        /// 优惠方式明细ID
        /// </summary>
        public string PreferentialQuomodoIDs
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrPPDetailIDs"]);
            }
            set
            {
                objItemRow["fchrPPDetailIDs"] = value;
            }
        }
        /// <summary>
        /// 促销单元组ID
        /// </summary>
        public string BluePrintID
        {
            get
            {
                // Exposed as text over fchrPromotionUnitGroupID. The getter and setter do nothing
                // beyond the pass-through.
                return Tools.GetStringColumnValue(objItemRow["fchrPromotionUnitGroupID"]);
            }
            set
            {
                objItemRow["fchrPromotionUnitGroupID"] = value;
            }
        }
        /// <summary>
        /// 零售单明细ID
        /// </summary>
        public string RetailVouchDetailID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrRetailVouchDetailID"]);
            }
            set
            {
                objItemRow["fchrRetailVouchDetailID"] = value;
            }
        }
        /// <summary>
        /// 原单销售日期
        /// </summary>
        public string OldSellDate
        {
            get
            {
                // Date kept as a string over fdtmOldSellDate. The setter passes the string to the
                // cell unchanged, so the column's own type decides how it is stored.
                return Tools.GetStringColumnValue(objItemRow["fdtmOldSellDate"]);
            }
            set
            {
                objItemRow["fdtmOldSellDate"] = value;
            }
        }
        /// <summary>
        /// 商品促销ID
        /// </summary>
        public string SalesPromotionID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrPromotionPloyID"]);
            }
            set
            {
                objItemRow["fchrPromotionPloyID"] = value;
            }
        }
        /// <summary>
        /// 组号
        /// </summary>
        public string TeamNum
        {
            get
            {
                // Exposed as a string although the column name starts with fint. The setter passes
                // the string to the cell unchanged.
                return Tools.GetStringColumnValue(objItemRow["fintTeamNum"]);
            }
            set
            {
                objItemRow["fintTeamNum"] = value;
            }
        }
        /// <summary>
        /// 是否代金券
        /// </summary>
        public bool IsGiftToken
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitIsGiftToken"]);
            }
            set
            {
                objItemRow["fbitIsGiftToken"] = value;
            }
        }
        /// <summary>
        /// 是否电子代金券
        /// </summary>
        public bool IsElecGiftToken
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitElecGift"]);
            }
            set
            {
                objItemRow["fbitElecGift"] = value;
            }
        }
        /// <summary>
        /// 是否储值卡
        /// </summary>
        public bool IsStoredCard
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitIsStoredCard"]);
            }
            set
            {
                objItemRow["fbitIsStoredCard"] = value;
            }
        }
        /// <summary>
        /// 商品类型
        /// </summary>
        public int IntItemType
        {
            get
            {
                // Numeric item type from ftinItemType. It is separate from the text column behind
                // ItemType and from ftinItemModel behind ItemModel, and none of the three is kept
                // in step with the others here.
                return Tools.GetIntColumnValue(objItemRow["ftinItemType"]);
            }
            set
            {
                objItemRow["ftinItemType"] = value;
            }
        }
        /// <summary>
        /// 商品年
        /// </summary>
        public string Year
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrYear"]);
            }
            set
            {
                objItemRow["fchrYear"] = value;
            }
        }
        /// <summary>
        /// 商品季
        /// </summary>
        public string Quarter
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrQuarter"]);
            }
            set
            {
                objItemRow["fchrQuarter"] = value;
            }
        }
        /// <summary>
        /// 商品类型
        /// </summary>
        public string ItemType
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrItemType"]);
            }
            set
            {
                objItemRow["fchrItemType"] = value;
            }
        }
        /// <summary>
        /// 备注
        /// </summary>
        public string Memo
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrMemo"]);
            }
            set
            {
                objItemRow["fchrMemo"] = value;
            }
        }
        /// <summary>
        /// 原单商品ID
        /// </summary>
        public string BackItemID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrBackID"]);
            }
            set
            {
                objItemRow["fchrBackID"] = value;
            }
        }
        /// <summary>
        /// 折扣率
        /// </summary>
        public double DiscountRate
        {
            get
            {
                // Stored and returned as written, with no rounding, unlike the price properties
                // that pass through SysPara.FormatPrice.
                return Tools.GetDblColumnValue(objItemRow["flotDiscountRate"]);
            }
            set
            {
                objItemRow["flotDiscountRate"] = value;
            }
        }
        /// <summary>
        /// 生产日期
        /// </summary>
        public string ProduceDate
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fdtmProducedate"]);
            }
            set
            {
                objItemRow["fdtmProducedate"] = value;
            }
        }
        /// <summary>
        /// 优惠说明(会员折扣,商品促销,会员折价)
        /// </summary>
        public int LargessType
        {
            get
            {
                // Codes 1 through 4 make IsLargess true. Other codes are still stored and returned
                // but do not mark a gift line.
                return Tools.GetIntColumnValue(objItemRow["ftinPresentType"]);
            }
            set
            {
                objItemRow["ftinPresentType"] = value;
            }
        }
        /// <summary>
        /// 是否赠品(会员换购,商品促销)
        /// </summary>
        public bool IsLargess
        {
            get
            {
                bool ret = false;
                // Any LargessType from 1 to 4 counts as a gift line. Zero, negatives and 5 or
                // above fall through and leave false; for example, ftinPresentType 3 gives true
                // and 0 gives false.
                switch (LargessType)
                {
                    case 1:
                        ret = true;
                        break;
                    case 2:
                        ret = true;
                        break;
                    case 3:
                        ret = true;
                        break;
                    case 4:
                        ret = true;
                        break;
                }
                return ret;
            }
        }
        /// <summary>
        /// 是否已经加入收银台
        /// </summary>
        public bool IsAddToCounter
        {
            get { return isAddToCounter; }
            set { isAddToCounter = value; }
        }
        /// <summary>
        /// 赠品商品id(会员换购,商品促销,会员折扣)
        /// </summary>
        public string LargessID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrLargessID"]);
            }
            set
            {
                objItemRow["fchrLargessID"] = value;
            }
        }
        /// <summary>
        /// 行号
        /// </summary>
        public int RowIndex
        {
            get
            {
                return intRowIndex;
            }
            set
            {
                intRowIndex = value;
            }
        }
        /// <summary>
        /// 商品信息--主要用于计算
        /// </summary>
        public ItemData ItemData
        {
            get
            {
                return objItemData;
            }
            set
            {
                objItemData = value;
                // ModelVIP gets the same ItemData object, so both work from the same item data.
                // IsReferData also reads CurReturnType from it.
                objModelVIP.ItemData = value;
            }
        }
        /// <summary>
        /// 是否序列号管理
        /// </summary>
        public bool IsSerialNo
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitSerialNo"]);
            }
            set
            {
                objItemRow["fbitSerialNo"] = value;
            }
        }
        /// <summary>
        /// 序列号
        /// </summary>
        public string SerialNO
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrSerialNO"]);
            }
            set
            {
                objItemRow["fchrSerialNO"] = value;
            }
        }
        /// <summary>
        /// 储蓄卡卡号
        /// </summary>
        public string SavingCardNO
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrSavingCardNO"]);
            }
            set
            {
                objItemRow["fchrSavingCardNO"] = value;
            }
        }
        /// <summary>
        /// 代金券卡号
        /// </summary>
        public string GiftTokenNO
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrGiftTokenNO"]);
            }
            set
            {
                objItemRow["fchrGiftTokenNO"] = value;
            }
        }
        /// <summary>
        /// 商品促销价格
        /// </summary>
        public double SalesPromotionPrice
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotPromotionPloyPrice"]);
            }
            set
            {
                // Rounded on write by formatting with the price format and parsing back. The
                // getter returns the stored value with no further rounding.
                objItemRow["flotPromotionPloyPrice"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// 标价
        /// </summary>
        public double QuotePrice
        {
            get
            {
                // When the line has a barcode discount (both BarcodeMoney and BarcodeQuantity
                // non-zero), the stored price is returned unrounded. Otherwise it is formatted
                // with the price format and parsed back, so with a two-decimal format 9.999 reads
                // as 10.
                if (BarcodeMoney != 0 && BarcodeQuantity != 0)
                {
                    return Tools.GetDblColumnValue(objItemRow["flotQuotePrice"]);
                }
                string ret = Tools.GetDblColumnValue(objItemRow["flotQuotePrice"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                // This setter reads BarcodeMoney and BarcodeQuantity from the row, so set those
                // first. If they are still zero when QuotePrice is written, the value is rounded
                // and the extra precision is lost.
                if (BarcodeMoney != 0 && BarcodeQuantity != 0)
                {
                    objItemRow["flotQuotePrice"] = value;
                    return;
                }
                objItemRow["flotQuotePrice"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// 折后单价
        /// </summary>
        public double DisUnitPrice
        {
            get
            {
                // Discounted unit price stored and read as is, with none of the QuotePrice
                // rounding.
                return Tools.GetDblColumnValue(objItemRow["flotPrice"]);
            }
            set
            {
                objItemRow["flotPrice"] = value;
            }
        }
        /// <summary>
        /// 折扣额
        /// </summary>
        public double DiscountMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotDiscount"]);
            }
            set
            {
                objItemRow["flotDiscount"] = value;
            }
        }
        /// <summary>
        /// 实际销售金额（抹零后金额）
        /// </summary>
        public double FactSellMoneybyEfface
        {
            get
            {
                // Amount after effacing is a separate column from flotMoney. Writing one does not
                // update the other, and this one is not rounded on read.
                return Tools.GetDblColumnValue(objItemRow["flotFactSellMoneybyEfface"]);
            }
            set
            {
                objItemRow["flotFactSellMoneybyEfface"] = value;
            }
        }
        /// <summary>
        /// 实际销售金额
        /// </summary>
        public double FactSellMoney
        {
            get
            {
                // Only the getter rounds, using the money format, so a value written through the
                // setter can read back differently. For example, 3.14159 stored with a two-decimal
                // format reads as 3.14.
                string ret = Tools.GetDblColumnValue(objItemRow["flotMoney"]).ToString(SysPara.FormatMoney());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotMoney"] = value;
            }
        }
        /// <summary>
        /// 商品促销金额
        /// </summary>
        public double SalesPromotionMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotPromotionPloyMoney"]);
            }
            set
            {
                // Promotion amount is stored unrounded, while SalesPromotionPrice is rounded on
                // write.
                objItemRow["flotPromotionPloyMoney"] = value;
            }
        }
        /// <summary>
        /// 应收金额
        /// </summary>
        public double AccountReceivable
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotAccountReceivable"]);
            }
            set
            {
                objItemRow["flotAccountReceivable"] = value;
            }
        }
        /// <summary>
        /// 会员
        /// </summary>
        public ModelVIP ModelVIP
        {
            get
            {
                // Returns the held object, which is the one that received ItemRow and ItemData if
                // they were set after it.
                return objModelVIP;
            }
            set
            {
                objModelVIP = value;
            }
        }

        /// <summary>
        /// 是否是第一优惠规则(是否是商品促销)
        /// </summary>
        public bool IsFirstVipPriceRule
        {
            get
            {
                // Simply the negation of IsSalesPromotion, so it reads the IsSalesPromotion column
                // each time.
                return !IsSalesPromotion;
            }
        }
        /// <summary>
        /// 是否可以当作内卡参加优惠
        /// </summary>
        public bool IsCanBeDiscountCard
        {
            get
            {
                // Stored as the text 是 or 否, not as a bool. Only an exact 是 reads as true; empty
                // or any other text gives false.
                string strCanBeDiscountCard = Tools.GetStringColumnValue(objItemRow["fbitDiscount"]);
                bool ret = false;
                if (strCanBeDiscountCard.Equals("是"))
                {
                    ret = true;
                }
                return ret;
            }
            set
            {
                // The setter always writes one of the two words, so a value set here reads back
                // the same through the getter.
                string strCanBeDiscountCard = "否";
                if (value)
                {
                    strCanBeDiscountCard = "是";
                }
                objItemRow["fbitDiscount"] = strCanBeDiscountCard;
            }
        }

        /// <summary>
        /// 是否应用了优惠卡
        /// </summary>
        public bool IsDiscountCard
        {
            get
            {
                // Boolean column whose name has no type prefix, unlike most columns in this row.
                return Tools.GetBoolColumnValue(objItemRow["IsDiscountCard"]);
            }
            set
            {
                objItemRow["IsDiscountCard"] = value;
            }
        }
         
        /// <summary>
        /// 优惠卡编码
        /// </summary>
        public string DiscountCardCode
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrDiscountCardCode"]);
            }
            set
            {
                objItemRow["fchrDiscountCardCode"] = value;
            }
        }
        /// <summary>
        /// 会员优惠金额
        /// </summary>
        public double DiscountCardMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotDiscountCardMoney"]);
            }
            set
            {
                objItemRow["flotDiscountCardMoney"] = value;
            }
        }
        /// <summary>
        /// 会员优惠折扣
        /// </summary>
        public double DiscountCardRate
        {
            get
            {
                // Rate for the discount card, kept apart from the amount in flotDiscountCardMoney.
                // Neither is computed from the other here.
                return Tools.GetDblColumnValue(objItemRow["DiscountCardRate"]);
            }
            set
            {
                objItemRow["DiscountCardRate"] = value;
            }
        }

        /// <summary>
        /// VIP归类折扣率（等级卡折扣  10.1修改）
        /// </summary>
        public double CardTypeDisRate
        {
            get
            {
                // Card-type rate and CardTypeDisMoney are independent cells, and neither is
                // derived from the other in this class.
                return Tools.GetDblColumnValue(objItemRow["CardTypeDisRate"]);
            }
            set
            {
                objItemRow["CardTypeDisRate"] = value;
            }
        }
        /// <summary>
        /// VIP归类折扣金额（等级卡折扣  10.1修改）
        /// </summary>
        public double CardTypeDisMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotCardTypeDisMoney"]);
            }
            set
            {
                objItemRow["flotCardTypeDisMoney"] = value;
            }
        }

        /// <summary>
        /// 场景折折扣率
        /// </summary>
        public double FirstSceneDiscountRate
        {
            get
            {
                // First scene discount rate has its own column, separate from SceneDiscountRate.
                // The two are not kept in step here.
                return Tools.GetDblColumnValue(objItemRow["flotFirstLocaleDiscountRate"]);
            }
            set
            {
                objItemRow["flotFirstLocaleDiscountRate"] = value;
            }
        }
        /// <summary>
        /// 场景折扣金额
        /// </summary>
        public double SceneDiscountMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotLocaleDiscount"]);
            }
            set
            {
                objItemRow["flotLocaleDiscount"] = value;
            }
        }
        /// <summary>
        /// 场景折扣率
        /// </summary>
        public double SceneDiscountRate
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotLocaleDiscountRate"]);
            }
            set
            {
                objItemRow["flotLocaleDiscountRate"] = value;
            }
        }
        /// <summary>
        /// 场景折扣价格
        /// </summary>
        public double SceneDiscountPrice
        {
            get
            {
                // Read as a double although the column name starts with fint, so the stored cell
                // type must be convertible by Tools.GetDblColumnValue.
                return Tools.GetDblColumnValue(objItemRow["fintLocaleDiscountPrice"]);
            }
            set
            {
                objItemRow["fintLocaleDiscountPrice"] = value;
            }
        }
        /// <summary>
        /// 是否应用场景折
        /// </summary>
        public bool IsSceneDiscount
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["IsSceneDiscount"]);
            }
            set
            {
                objItemRow["IsSceneDiscount"] = value;
            }
        }
        /// <summary>
        /// 打折类型
        /// </summary>
        public string SceneDiscountType
        {
            get
            {
                // Exposed as a string over a column whose name starts with fint. The setter passes
                // the string through unchanged.
                return Tools.GetStringColumnValue(objItemRow["fintLocaleDiscountType"]);
            }
            set
            {
                objItemRow["fintLocaleDiscountType"] = value;
            }
        }

        /// <summary>
        /// 操作员ID
        /// </summary>
        public string EmployeeID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrEmployeeID"]);
            }
            set
            {
                objItemRow["fchrEmployeeID"] = value;
            }
        }
        /// <summary>
        /// 操作员姓名
        /// </summary>
        public string EmployeeName
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrEmployeeName"]);
            }
            set
            {
                objItemRow["fchrEmployeeName"] = value;
            }
        }
        /// <summary>
        /// 操作员编码
        /// </summary>
        public string EmployeeCode
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrEmployeeCode"]);
            }
            set
            {
                objItemRow["fchrEmployeeCode"] = value;
            }
        }
        /// <summary>
        /// 操作人
        /// </summary>
        public string OtherOperator
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrOtherOperator"]);
            }
            set
            {
                objItemRow["fchrOtherOperator"] = value;
            }
        }
        /// <summary>
        /// 促销组合ID
        /// </summary>
        public string PromotionGroupId
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrPromotionID"]);
            }
            set
            {
                objItemRow["fchrPromotionID"] = value;
            }
        }
        /// <summary>
        /// 促销组合类型
        /// </summary>
        public int PromotionGroupType
        {
            get
            {
                // Promotion group type stored as an integer code. IsPromotionGroup looks only at
                // PromotionGroupId, not at this value.
                return Tools.GetIntColumnValue(objItemRow["ftinPromotionType"]);
            }
            set
            {
                objItemRow["ftinPromotionType"] = value;
            }
        }
        /// <summary>
        /// 是否赠送
        /// </summary>
        public Hashtable IsFreeItem
        {
            get
            {
                // Returns the held Hashtable itself, so entries a caller adds change this object's
                // state directly. Both Hashtables live only on the object and are not saved in the
                // row.
                return fbitfree;
            }
            set
            {
                fbitfree = value;
            }
        }
        /// <summary>
        /// 赠送商品
        /// </summary>
        public Hashtable FreeItem
        {
            get
            {
                return fchrfree;
            }
            set
            {
                fchrfree = value;
            }
        }
        /// <summary>
        /// 特批
        /// </summary>
        public string Special
        {
            get
            {
                // Trimmed on read, so a padded value such as " 1 " is compared as "1" in IsSpecial
                // and SpecialShow.
                return Tools.GetStringColumnValue(objItemRow["fbitSpecial"]).Trim();
            }
            set
            {
                // Writes the raw code and its display label together. Writing fbitSpecial directly
                // through ItemRow would leave fbitSpecialShow unchanged.
                objItemRow["fbitSpecial"] = value;
                // SpecialDisplay calls Trim on the value, so assigning null to Special throws
                // NullReferenceException after fbitSpecial has already been written.
                objItemRow["fbitSpecialShow"] = SpecialDisplay(value);
            }
        }
        /// <summary>
        /// 价格特批商品
        /// </summary>
        public string PromotionPriceSpecial
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrPromotionPriceSpecial"]);
            }
            set
            {
                objItemRow["fchrPromotionPriceSpecial"] = value;
            }
        }

        /// <summary>
        /// 是否是特批
        /// </summary>
        public bool IsSpecial
        {
            get
            {
                bool ret = false;
                // Any trimmed Special other than 否, empty or 0 counts as approved. For example, 2
                // or 二 gives true, and " 0 " gives false after trimming.
                ret = (Special != "否" && Special != string.Empty && Special != "0") ? true : false;
                return ret;
            }
        }
        /// <summary>
        /// 特批显示
        /// </summary>
        public string SpecialShow
        {
            get
            {
                // Computed from Special each time, not read back from the fbitSpecialShow column.
                return (this.SpecialDisplay(Special));
            }
        }

        #region 增加GUID主键 2011-4-7
        /// <summary>
        /// GUID主键属性
        /// </summary>
        public string GUID
        {
            get
            {
                // GUID is kept as text in its own column. This class neither generates nor checks
                // it.
                return Tools.GetStringColumnValue(objItemRow["GUID"]);
            }
            set
            {
                objItemRow["GUID"] = value;
            }
        }
        #endregion

        /// <summary>
        /// 商品ID
        /// </summary>
        public string ItemID
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrItemID"]);
            }
            set
            {
                objItemRow["fchrItemID"] = value;
            }
        }
        /// <summary>
        /// 名称
        /// </summary>
        public string ItemName
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrItemName"]);
            }
            set
            {
                objItemRow["fchrItemName"] = value;
            }
        }
        /// <summary>
        /// 编码
        /// </summary>
        public string ItemCode
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrItemCode"]);
            }
            set
            {
                objItemRow["fchrItemCode"] = value;
            }
        }
        /// <summary>
        /// 单位名称
        /// </summary>
        public string UnitName
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["fchrUnitName"]);
            }
            set
            {
                objItemRow["fchrUnitName"] = value;
            }
        }
        /// <summary>
        /// 批次号编码
        /// </summary>
        public string BatchCode
        {
            get
            {
                // Batch code pass-through. IsBatch is a separate flag column and is not derived
                // from this value.
                return Tools.GetStringColumnValue(objItemRow["fchrBatchCode"]);
            }
            set
            {
                objItemRow["fchrBatchCode"] = value;
            }
        }
        /// <summary>
        /// 优惠标记
        /// </summary>
        public string DiscountTag
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["DiscountTag"]);
            }
            set
            {
                objItemRow["DiscountTag"] = value;
            }
        }
        /// <summary>
        /// 优惠类型
        /// </summary>
        public string DiscountType
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["DiscountType"]);
            }
            set
            {
                objItemRow["DiscountType"] = value;
            }
        }
        /// <summary>
        /// 优惠名称
        /// </summary>
        public string DiscountName
        {
            get
            {
                return Tools.GetStringColumnValue(objItemRow["DiscountName"]);
            }
            set
            {
                objItemRow["DiscountName"] = value;
            }
        }
        /// <summary>
        /// 是否参考数据
        /// </summary>
        /// <returns></returns>
        public bool IsReferData
        {
            get
            {
                // A line is reference data when its quantity is present and negative and it
                // carries an original detail ID in fchrCoRetailDetailID. It is also reference data
                // whenever ItemData marks the current return as ReturnType.ECOrder, whatever the
                // row holds. For example, quantity -2 with a detail ID gives true, while -2 with
                // none gives false unless that return type is set. DBNull.ToString() yields an
                // empty string, so a null detail ID counts as absent.
                if ((objItemRow["flotQuantity"] != DBNull.Value && Tools.GetDblColumnValue(objItemRow["flotQuantity"]) < 0 && !string.IsNullOrEmpty(objItemRow["fchrCoRetailDetailID"].ToString())) || ItemData.CurReturnType == ReturnType.ECOrder)
                    return true;
                else
                    return false;
            }
        }
        /// <summary>
        /// 价格是否可以修改
        /// </summary>
        public bool IsPriceCanBeModify
        {
            get
            {
                // Uses the same 是/否 text encoding as IsCanBeDiscountCard; only an exact 是 is true.
                string strPriceCanBeModify = Tools.GetStringColumnValue(objItemRow["PriceCanBeModify"]);
                bool ret = false;
                if (strPriceCanBeModify.Equals("是"))
                {
                    ret = true;
                }
                return ret;
            }
            set
            {
                string strPriceCanBeModify = "否";
                if (value)
                {
                    strPriceCanBeModify = "是";
                }
                objItemRow["PriceCanBeModify"] = strPriceCanBeModify;
            }
        }
        /// <summary>
        /// 是否是促销商品
        /// </summary>
        public bool IsSalesPromotion
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["IsSalesPromotion"]);
            }
            set
            {
                objItemRow["IsSalesPromotion"] = value;
            }
        }
        /// <summary>
        /// 商品库存量
        /// </summary>
        public double StocksQuantity
        {
            get
            {
                // Stock quantity cached on the row. Nothing here reads it to limit Quantity.
                return Tools.GetDblColumnValue(objItemRow["flotStocksQuantity"]);
            }
            set
            {
                objItemRow["flotStocksQuantity"] = value;
            }
        }
        /// <summary>
        /// 是否是组合促销
        /// </summary>
        public bool IsPromotionGroup
        {
            get
            {
                // Any non-empty promotion ID marks a group line, whatever PromotionGroupType
                // holds.
                if (PromotionGroupId.Equals("")) return false; else return true;
            }
        }
        /// <summary>
        /// 是否末端组合促销
        /// </summary>
        public bool IsEndPromotionGroup
        {
            get
            {
                // End-of-group flag is stored independently, so it can be true on a line whose
                // PromotionGroupId is empty.
                bool ret = Tools.GetBoolColumnValue(objItemRow["fbitEndPromotion"]);
                return ret;
            }
            set
            {
                objItemRow["fbitEndPromotion"] = value;
            }
        }
        /// <summary>
        /// 是不是批次管理
        /// </summary>
        public bool IsBatch
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitBatch"]);
            }
            set
            {
                objItemRow["fbitBatch"] = value;
            }
        }
        /// <summary>
        /// 是不是有效期
        /// </summary>
        public bool IsValidday
        {
            get
            {
                return Tools.GetBoolColumnValue(objItemRow["fbitValidday"]);
            }
            set
            {
                objItemRow["fbitValidday"] = value;
            }
        }
        /// <summary>
        /// 抹零金额
        /// </summary>
        public double EffaceMoney
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotEffaceMoney"]);
            }
            set
            {
                objItemRow["flotEffaceMoney"] = value;
            }
        }
        /// <summary>
        /// 是否享受抹零
        /// </summary>
        public bool IsEfface
        {
            get
            {
                bool ret = false;
                // Only a positive effaced amount counts; zero or a negative amount reads as false.
                if (this.EffaceMoney > 0)
                {
                    ret = true;
                }
                return ret;
            }
        }

        /// <summary>
        /// 数量，主要服务于界面的。
        /// </summary>
        public double Quantity
        {
            get
            {
                // This column also drives IsReturn, IsReferData and IsBackItemNotRefer, so
                // changing its sign changes all three flags.
                return Tools.GetDblColumnValue(objItemRow["flotQuantity"]);
            }
            set
            {
                objItemRow["flotQuantity"] = value;
            }
        }


        /// <summary>
        /// 商品类型
        /// </summary>
        public int ItemModel
        {
            get
            {
                return Tools.GetIntColumnValue(objItemRow["ftinItemModel"]);
            }
            set
            {
                objItemRow["ftinItemModel"] = value;
            }
        }

        /// <summary>
        /// 设置优惠标记
        /// </summary>
        /// <param name="strDiscountType"></param>
        /// <param name="strCondition"></param>
        /// <returns></returns>
        public string DiscountTagFormat(string strDiscountType, string strCondition)
        {
            // Tags are kept as type=cond1,cond2 entries joined by semicolons. The method returns
            // the updated string and leaves DiscountTag unchanged, so the caller must assign the
            // result.
            string[] arrDiscountType;
            string ret = DiscountTag;
            // The type is looked for as a substring anywhere in the whole tag. When it is absent,
            // a new entry is appended and any leading semicolon is trimmed, so an empty tag with
            // type A and condition 1 gives A=1.
            if (ret.IndexOf(strDiscountType).Equals(-1))
            {
                ret = ret + ";" + strDiscountType + "=" + strCondition;
                ret = ret.TrimStart(";".ToCharArray());
            }
            else
            {
                // Each entry containing the type has its condition list scanned, and an exact
                // match returns the tag untouched. Every matching entry must contain an equals
                // sign, or the [1] index throws IndexOutOfRangeException.
                string[] arrDiscountTypes = ret.Split(";".ToCharArray());
                for (int i = 0; i < arrDiscountTypes.Length; i++)
                {
                    if (arrDiscountTypes[i].IndexOf(strDiscountType) > -1)
                    {
                        arrDiscountType = arrDiscountTypes[i].Split("=".ToCharArray())[1].Split(",".ToCharArray());
                        for (int j = 0; j < arrDiscountType.Length; j++)
                        {
                            if (arrDiscountType[j].Equals(strCondition))
                            {
                                return ret;
                            }
                            else
                            {
                                // The new condition is inserted right after type= only once the
                                // last condition fails to match, so it goes to the front: A=1 with
                                // condition 2 becomes A=2,1. String.Replace acts on every
                                // occurrence of type= in the tag.
                                if (j.Equals(arrDiscountType.Length - 1))
                                {
                                    ret = ret.Replace(strDiscountType + "=", strDiscountType + "=" + strCondition + ",");
                                }
                            }
                        }
                    }
                }
            }
            // Trims again so the path that edited an existing entry returns a tag with no leading
            // semicolon.
            ret = ret.TrimStart(";".ToCharArray());
            return ret;
        }
        /// <summary>
        /// 设置优惠类型
        /// </summary>
        /// <param name="strDiscountType"></param>
        /// <returns></returns>
        public string DiscountTypeFormat(string strDiscountType)
        {
            // Presence is checked in DiscountTag, not in DiscountType, so call this before the new
            // tag is stored; once DiscountTag names the type, nothing is appended. Entries are
            // joined with plus signs: an empty type plus VIP gives VIP, and VIP plus Card gives
            // VIP+Card. Like the tag method, it returns the string without storing it.
            string ret = DiscountType;
            if (DiscountTag.IndexOf(strDiscountType).Equals(-1))
            {
                ret = ret + "+" + strDiscountType;
            }
            ret = ret.TrimStart("+".ToCharArray());
            return ret;
        }
        /// <summary>
        /// 特批显示
        /// </summary>
        /// <param name="fbitspecial"></param>
        /// <returns></returns>
        private string SpecialDisplay(string fbitspecial)
        {
            // Trims first, then maps the digits 1 to 6 and the numerals 一 to 六 to level labels.
            // Zero, 否 and any unlisted value give 否; for example, 3 or 三 gives 三级.
            fbitspecial = fbitspecial.Trim();
            string ret = "否";
            switch (fbitspecial)
            {
                case "0":
                    ret = "否";
                    break;
                case "否":
                    ret = "否";
                    break;
                case "1":
                    ret = "一级";
                    break;
                case "一":
                    ret = "一级";
                    break;
                case "2":
                    ret = "二级";
                    break;
                case "二":
                    ret = "二级";
                    break;
                case "3":
                    ret = "三级";
                    break;
                case "三":
                    ret = "三级";
                    break;
                case "4":
                    ret = "四级";
                    break;
                case "四":
                    ret = "四级";
                    break;
                case "5":
                    ret = "五级";
                    break;
                case "五":
                    ret = "五级";
                    break;
                case "6":
                    ret = "六级";
                    break;
                case "六":
                    ret = "六级";
                    break;
                default:
                    ret = "否";
                    break;
            }
            return ret;
        }
        #endregion

        #region 对商品表添加一列IsReturn 2011-4-10
        /// <summary>
        /// 是否退货行
        /// </summary>
        public bool IsReturn
        {
            get
            {
                // Any negative quantity marks a return line, whether or not it refers to an
                // original sale.
                if (Tools.GetDblColumnValue(objItemRow["flotQuantity"]) < 0)
                    return true;
                else
                    return false;
            }
            set
            {
                objItemRow["flotQuantity"] = value;
            }
        }
        #endregion

        #region 新退货模块修改 2011-4-12
        /// <summary>
        /// 参考数量
        /// </summary>
        public double ReferQuantity
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotReferQuantity"]);
            }
            set
            {
                // For reference lines, a positive value is stored negated to match the negative
                // return quantity: 3 becomes -3, while 0 and negatives are kept. IsReferData reads
                // flotQuantity, fchrCoRetailDetailID and ItemData, so set those first or the sign
                // rule will not apply.
                objItemRow["flotReferQuantity"] = ((IsReferData) && (value > 0)) ? (-value) : value;
            }
        }
        /// <summary>
        /// 参考价格
        /// </summary>
        public double ReferPrice
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotReferPrice"]);
            }
            set
            {
                // Same sign rule as ReferQuantity: a reference line given price 5.5 stores -5.5,
                // and a non-reference line stores 5.5.
                objItemRow["flotReferPrice"] = ((IsReferData) && (value > 0)) ? (-value) : value;
            }
        }
        /// <summary>
        /// 柜台号
        /// </summary>
        public string PosID
        {
            get
            {
                // Counter ID is per line, so lines in one document can carry different counters.
                string strPosID = Tools.GetStringColumnValue(objItemRow["fchrPosID"]);
                return strPosID;
            }
            set
            {
                objItemRow["fchrPosID"] = value;
            }
        }
        /// <summary>
        /// 柜台名
        /// </summary>
        public string PosName
        {
            get
            {
                string strPosName = Tools.GetStringColumnValue(objItemRow["fchrPosName"]);
                return strPosName;
            }
            set
            {
                objItemRow["fchrPosName"] = value;
            }
        }
        /// <summary>
        /// 非参考原单商品
        /// </summary>
        public bool IsBackItemNotRefer
        {
            get
            {
                // Negative quantity with no original detail ID. This is the opposite of the
                // row-based half of IsReferData, but the ECOrder return type can still make such a
                // line reference data too.
                if ((Tools.GetDblColumnValue(objItemRow["flotQuantity"]) < 0) && (string.IsNullOrEmpty(Tools.GetStringColumnValue(objItemRow["fchrCoRetailDetailID"]))))
                    return true;
                else
                    return false;
            }
        }
        #endregion

        #region VIP价格相关处理
        /// <summary>
        /// VIP价格1
        /// </summary>
        public double VIPPrice1
        {
            get
            {
                // VIP prices 1 to 6 are rounded with the price format both when written and when
                // read, unlike VipPrice below, which is stored and read unrounded.
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice1"]).ToString(SysPara.FormatPrice());                
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice1"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// VIP价格2
        /// </summary>
        public double VIPPrice2
        {
            get
            {
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice2"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice2"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// VIP价格3
        /// </summary>
        public double VIPPrice3
        {
            get
            {
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice3"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice3"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// VIP价格4
        /// </summary>
        public double VIPPrice4
        {
            get
            {
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice4"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice4"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// VIP价格5
        /// </summary>
        public double VIPPrice5
        {
            get
            {
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice5"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice5"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        /// <summary>
        /// VIP价格6
        /// </summary>
        public double VIPPrice6
        {
            get
            {
                string ret = Tools.GetDblColumnValue(objItemRow["flotVIPPrice6"]).ToString(SysPara.FormatPrice());
                return Tools.GetDblColumnValue(ret);
            }
            set
            {
                objItemRow["flotVIPPrice6"] = Tools.GetDblColumnValue(value.ToString(SysPara.FormatPrice()));
            }
        }
        #endregion
        #region 预售单修改 2011-4-20
        /// <summary>
        /// 变更单号
        /// </summary>
        public string ChangeNo
        {
            get
            {
                // Change number kept as plain text, with no conversion beyond the Tools string
                // helper.
                string strChangeNo = Tools.GetStringColumnValue(objItemRow["fchrChangeNo"]);
                return strChangeNo;
            }
            set
            {
                objItemRow["fchrChangeNo"] = value;
            }
        }
        /// <summary>
        /// 是商城订单
        /// </summary>
        public bool IsECOrder
        {
            get
            {
                // A non-empty value in either the store order detail ID or the DRP order detail ID
                // is enough. Both are read through the string helper, so the check is on length
                // only.
                if ((Tools.GetStringColumnValue(objItemRow["fchrECOrderDetailID"]).Length > 0) || (Tools.GetStringColumnValue(objItemRow["fchrDRPECOrderDetailID"]).Length > 0))
                    return true;
                else
                    return false;
            }
        }
        #endregion
        #region 折扣存期专用 2011-6-20
        /// <summary>
        /// 优惠后的单价
        /// </summary>
        public double RealPrice
        {
            get
            {
                return Tools.GetDblColumnValue(objItemRow["flotrealprice"]);
            }
            set
            {
                // Price after discounts is stored as given. It is not recomputed from QuotePrice,
                // DiscountRate or any other column here.
                objItemRow["flotrealprice"] = value;
            }
        }
        #endregion
        #region 条码折扣专用
        /// <summary>
        /// 商品条码优惠金额
        /// </summary>
        public double BarcodeMoney
        {
            get
            {
                // Together with BarcodeQuantity, a non-zero value here switches QuotePrice to
                // unrounded storage and reading.
                return Tools.GetDblColumnValue(objItemRow["flotBarcodeMoney"]);
            }
            set
            {
                objItemRow["flotBarcodeMoney"] = value;
            }
        }
        /// <summary>
        /// 商品条码折扣数量
        /// </summary>
        public double BarcodeQuantity
        {
            get
            {
                // Both barcode values must be non-zero for QuotePrice to skip rounding. A zero
                // quantity with a non-zero amount still rounds.
                return Tools.GetDblColumnValue(objItemRow["flotBarcodeQuantity"]);
            }
            set
            {
                objItemRow["flotBarcodeQuantity"] = value;
            }
        }
        #endregion
        /// <summary>
        /// VIP价格
        /// </summary>
        public double VipPrice
        {
            get
            {
                // Stored and read without the price-format rounding applied to VIPPrice1 through
                // VIPPrice6.
                return Tools.GetDblColumnValue(objItemRow["flotVipPrice"]);
            }
            set
            {
                objItemRow["flotVipPrice"] = value;
            }
        }
    }
}
