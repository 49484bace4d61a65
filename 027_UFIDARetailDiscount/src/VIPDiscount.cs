/*
 * Member discount: ItemDiscount on a single item first checks the bill state. It then takes the
 * member as an XML Data element, either from DealVipParamHandle or from a member-card form loaded
 * by reflection. SetVipInfo writes the member into the 'VIP折扣' attributes of the discount info.
 * The ItemData overload then reads those attributes back and reprices each eligible row from
 * ModelVIP.VIPUnitPrice. CancelDiscount puts VIP rows back at the quote price and clears the
 * member attributes. The discount-info attributes are the state shared between these calls.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// VIP折扣：取会员（收银界面的会员输入或会员卡窗体返回的 Data 节点），记入折扣信息，
    /// 再按会员卡类型的折扣等级把各商品行重算为会员价。
    /// </summary>
    public class VIPDiscount : IDiscount
    {
        /// <summary>
        /// 收银界面取会员参数：把 &lt;Data VipCardCode=... /&gt; 写入 OutXML，取消时留空
        /// </summary>
        public delegate void DealVipParamDelegate(StringBuilder OutXML);

        /// <summary>
        /// 设置后由收银界面提供会员参数，否则弹出会员卡窗体
        /// </summary>
        public static event DealVipParamDelegate DealVipParamHandle;

        public VIPDiscount()
        {
        }

        #region IDiscount 成员
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // When the gate fails, no member is asked for and nothing changes.
            if (!ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo))
            {
                return false;
            }
            // 新录入的商品（收银界面置“是新商品”）：按单据已有的会员计算，不再取会员
            if (Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "是新商品")))
            {
                // The flag is cleared before repricing, so only this call skips asking for a
                // member and the next one asks again.
                objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "是新商品", "False");
                ItemData objNewItemData = objModelItem.ItemData;
                return ItemDiscount(ref objNewItemData, ref objMdlDisInfo);
            }
            string strVipXml = GetVipParameter();
            // An empty string means the member entry was cancelled or declined. The discount info
            // and the rows stay unchanged.
            if (string.IsNullOrEmpty(strVipXml))
            {
                return false;
            }
            SetVipInfo(objMdlDisInfo, strVipXml);
            ItemData objItemData = objModelItem.ItemData;
            return ItemDiscount(ref objItemData, ref objMdlDisInfo);
        }

        /// <summary>
        /// 按折扣信息中的会员，把可享会员价的商品行重算为会员价
        /// </summary>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            // The rows are repriced only while 折扣状态 is True, which SetVipInfo sets and
            // CancelDiscount clears.
            if (!Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态")))
            {
                return false;
            }
            string strLevelID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣等级"));
            string strVipCode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号"));
            int intVipLevel = Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP等级"));
            for (int i = 0; i < objItemData.Count; i++)
            {
                ModelItem objItem = objItemData[i];
                // 促销、赠品、现场折扣、组合促销与引用的行保持原价格
                if (objItem.Quantity == 0 || objItem.IsSalesPromotion || objItem.IsLargess || objItem.IsSceneDiscount
                    || !string.IsNullOrEmpty(objItem.PromotionGroupId) || objItem.IsReferData)
                {
                    continue;
                }
                // Rows with zero quantity are also skipped. VIPUnitPrice is read only after
                // ModelVIP has the level, card code and refresh flag set for this row.
                objItem.ModelVIP.VipDiscountLevelID = strLevelID;
                objItem.ModelVIP.VIPCode = strVipCode;
                objItem.ItemRow["fintVipLevel"] = intVipLevel;
                objItem.ModelVIP.IsVIP = true;
                objItem.ModelVIP.needRefreshPrice = true;
                double dblVipPrice = objItem.ModelVIP.VIPUnitPrice;

                // Worked example: quantity 2, quote price 50 and member price 40 give a receivable
                // of 100 and an actual sale of 80. The discount money of 20 is copied into the
                // card-type, VIP and row discount fields.
                objItem.AccountReceivable = objItem.Quantity * objItem.QuotePrice;
                objItem.SalesPromotionPrice = objItem.DisUnitPrice = dblVipPrice;
                objItem.FactSellMoney = dblVipPrice * objItem.Quantity;
                objItem.CardTypeDisMoney = objItem.ModelVIP.VipDiscountMoney = objItem.DiscountMoney
                    = objItem.AccountReceivable - objItem.FactSellMoney;
                objItem.CardTypeDisRate = objItem.ModelVIP.VipDiscountRate = objItem.DiscountRate
                    = ItemData.Mod(objItem.FactSellMoney, objItem.AccountReceivable) * 100;
                // Each changed row is written back with Update, and the totals are recomputed once
                // after the loop.
                objItemData.Update(objItem, i);
            }
            objItemData.DataTotals();
            return true;
        }

        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            for (int i = 0; i < objItemData.Count; i++)
            {
                ModelItem objItem = objItemData[i];
                // Only rows marked as VIP are reset, and promotion and gift rows keep their
                // prices. Other rows the VIP pass skipped never had IsVIP set by it.
                if (!objItem.ModelVIP.IsVIP || objItem.IsSalesPromotion || objItem.IsLargess)
                {
                    continue;
                }
                objItem.ModelVIP.VipDiscountLevelID = "";
                objItem.ModelVIP.VIPCode = "";
                objItem.ItemRow["fintVipLevel"] = 0;
                objItem.ModelVIP.IsVIP = false;
                // The row goes back to the quote price: discount money 0 and rate 100.
                objItem.AccountReceivable = objItem.Quantity * objItem.QuotePrice;
                objItem.SalesPromotionPrice = objItem.DisUnitPrice = objItem.QuotePrice;
                objItem.FactSellMoney = objItem.QuotePrice * objItem.Quantity;
                objItem.CardTypeDisMoney = objItem.ModelVIP.VipDiscountMoney = objItem.DiscountMoney = 0;
                objItem.CardTypeDisRate = objItem.ModelVIP.VipDiscountRate = objItem.DiscountRate = 100;
                objItemData.Update(objItem, i);
            }
            // The card, consumer, class, level and status attributes are cleared. 折扣状态 False makes
            // any later ItemDiscount on the item data do nothing until a member is set again. The
            // birthday attributes and the contact and cash-code fields set by SetVipInfo are not
            // touched here.
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", "");
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", "");
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", "");
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP等级", "0");
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣等级", "");
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "False");
            objMdlDisInfo.VipConsumerID = "";
            objMdlDisInfo.VIPCardClassID = "";
            objItemData.DataTotals();
            return true;
        }

        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ItemData objItemData = objModelItem.ItemData;
            return CancelDiscount(ref objItemData, ref objMdlDisInfo);
        }

        /// <summary>
        /// 会员折扣只在销售状态、未取货的单据、没有现场折扣时进行
        /// </summary>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // The checks run in order: not in sale state, a PresellState above 2, or an active
            // on-site discount each refuse the member discount.
            if (!ItemData.IsSaleState)
            {
                return false;
            }
            if (objModelItem.ItemData.PresellState > 2)
            {
                return false;
            }
            if (Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态")))
            {
                return false;
            }
            return true;
        }
        #endregion

        /// <summary>
        /// 取会员参数：收银界面提供的，或会员卡窗体（UFIDA.Retail.RetailReceipt.frmVipCardCode）确定后放在 Tag 的
        /// </summary>
        private string GetVipParameter()
        {
            // A subscribed handler takes priority, and the member-card form is then never loaded.
            if (DealVipParamHandle != null)
            {
                StringBuilder sbXml = new StringBuilder();
                DealVipParamHandle(sbXml);
                return sbXml.ToString();
            }
            // The assembly is loaded from the application start-up folder and the form is created
            // by its full type name, then shown modally.
            Assembly assembly = Assembly.LoadFile(Application.StartupPath + "\\UFIDA.Retail.RetailReceipt.dll");
            Form frmVip = (Form)assembly.CreateInstance("UFIDA.Retail.RetailReceipt.frmVipCardCode");
            frmVip.ShowDialog();
            // blnOK is read by reflection. Only a bool true returns the XML from Tag. Any other
            // value, including a missing or non-string Tag, gives an empty string. The form is
            // disposed after both values are read.
            object blnOK = frmVip.GetType().GetProperty("blnOK").GetValue(frmVip, null);
            string strXml = frmVip.Tag as string;
            frmVip.Dispose();
            return (blnOK is bool && (bool)blnOK) ? strXml : "";
        }

        /// <summary>
        /// 把会员的 Data 节点记入折扣信息
        /// </summary>
        public static void SetVipInfo(ModelDiscountInfo objMdlDisInfo, string strVipXml)
        {
            XmlDocument doc = new XmlDocument();
            // LoadXml throws on malformed XML. Attributes missing from Data come back from
            // GetAttribute as empty strings.
            doc.LoadXml(strVipXml);
            XmlElement data = doc.DocumentElement;
            string strLevelID = data.GetAttribute("VipDiscountLevelID");
            // VipDiscountLevelID is used as the card-type ID to look up fintVipLevel, which
            // becomes the VIP等级 attribute copied onto each repriced row.
            object level = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                "SELECT fintVipLevel FROM vipcardtype WHERE fchrVipCardTypeID=@id", new SqlParameter("@id", strLevelID));

            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", data.GetAttribute("VipCardCode"));
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", data.GetAttribute("VipConsumerID"));
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", data.GetAttribute("VIPCardClassID"));
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣等级", strLevelID);
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP等级", Tools.GetIntColumnValue(level).ToString());
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthYear", data.GetAttribute("BirthdayYear"));
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthMonth", data.GetAttribute("BirthdayMonth"));
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "BirthDay", data.GetAttribute("BirthdayDay"));
            // 折扣状态 is set to True only after the other member attributes are written.
            objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "True");

            objMdlDisInfo.VipConsumerID = data.GetAttribute("VipConsumerID");
            objMdlDisInfo.VIPCardClassID = data.GetAttribute("VIPCardClassID");
            objMdlDisInfo.VIPPointPayRuleID = data.GetAttribute("VIPPointPayRuleID");
            // VipPoint changes only when VipNewPoint is present, so an existing point value is
            // kept otherwise. All other fields are overwritten, with empty values when the
            // attribute is missing.
            if (data.HasAttribute("VipNewPoint"))
            {
                objMdlDisInfo.VipPoint = Tools.GetDblColumnValue(data.GetAttribute("VipNewPoint"));
            }
            objMdlDisInfo.WechatID = data.GetAttribute("WechatID");
            objMdlDisInfo.OpenID = data.GetAttribute("OpenID");
            objMdlDisInfo.VIPMobilePhone = data.GetAttribute("VIPMobilePhone");
            objMdlDisInfo.cashCode = data.GetAttribute("CashCode");
            objMdlDisInfo.cashCodeTopGatheringMoney = data.GetAttribute("CashCodeTopGatheringMoney");
            objMdlDisInfo.cashCodeBeforeMoney = Tools.GetDblColumnValue(data.GetAttribute("CashCodeBeforeMoney"));
            objMdlDisInfo.cashCodeBeforeDisMoney = Tools.GetDblColumnValue(data.GetAttribute("CashCodeBeforeDisMoney"));
            objMdlDisInfo.cashCodeMobilePhone = data.GetAttribute("CashCodeMobilePhone");
            objMdlDisInfo.cashCodeMemo = data.GetAttribute("CashCodeMemo");
        }
    }
}
