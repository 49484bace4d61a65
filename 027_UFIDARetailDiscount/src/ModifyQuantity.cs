/*
 * Recomputes a receipt line's money and discount fields after its quantity changes, and collects
 * the new quantity from modal dialogs. The ModelItem overload of ItemDiscount is the entry point.
 * It runs ExecuteDistinguish's checks unless the info is saving. It then calls
 * GetModifyQuantityData, which opens an input box (GetModifyQuantityParameter) or a return dialog
 * (GetReimbursementParameter), depending on the quantity's sign and sale mode.
 * ModifyQuantityDirectly then rebuilds receivable, sale, scene, VIP and card money, adjusts gift
 * counters, writes the row back to ItemData and reapplies discounts through EffaceMoney. The
 * dialogs are forms created by reflection from a DLL in the startup folder, exchanging XML strings
 * through their Tag property, and CheckItemStocks compares the requested quantity with summed
 * ItemStocks rows.
 */
using System.Xml;
using System.Windows.Forms;
using System.Data;
using System.Reflection;
using System.Text;
using System;
using System.Collections;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// 修改数量
    /// </summary>
    public class ModifyQuantity : IDiscount
    {
        /// <summary>
        /// 构造
        /// </summary>
        public ModifyQuantity()
        {
        }
        /// <summary>
        /// 直接修改室内数量
        /// </summary>
        /// <param name="objMdlItem">商品模型</param>
        /// <param name="objMdlDisInfo">折扣模型</param>
        /// <param name="oldQuantity">旧数量</param>
        /// <param name="newQuantity">新数量</param>
        public bool ModifyQuantityDirectly(ref ModelItem objMdlItem, ref ModelDiscountInfo objMdlDisInfo, double oldQuantity, double newQuantity)
        {
            // The quantity is stored first because every money field below is derived from it, for
            // example FactSellMoney = Quantity × DisUnitPrice, so 3 at 8.5 gives 25.5.
            objMdlItem.Quantity = newQuantity;
            // Zero or positive quantities only rebuild the sale money. Negative ones, the return
            // lines, also rebuild the scene discount price, money and rates from the discounted
            // and quoted prices.
            if (Tools.GetDblColumnValue(objMdlItem.Quantity) >= 0)
            {
                objMdlItem.FactSellMoney = objMdlItem.Quantity * objMdlItem.DisUnitPrice;
            }
            else
            {
                objMdlItem.FactSellMoney = objMdlItem.Quantity * objMdlItem.DisUnitPrice;
                objMdlItem.SceneDiscountPrice = objMdlItem.DisUnitPrice;
                // AccountReceivable is not recomputed for the new quantity until just below, so
                // this difference uses the value it held before this call.
                objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
                // The scene rate and the general discount rate both receive the same value:
                // ItemData.Mod of discounted price and quote price, multiplied by 100.
                objMdlItem.SceneDiscountRate = ItemData.Mod(objMdlItem.DisUnitPrice, objMdlItem.QuotePrice) * 100.00;
                objMdlItem.DiscountRate = ItemData.Mod(objMdlItem.DisUnitPrice, objMdlItem.QuotePrice) * 100.00;
            }
            // Receivable is the list value, quote price × quantity. With quote 10, quantity 3 and
            // FactSellMoney 25.5, this gives 30, and DiscountMoney becomes 4.5.
            objMdlItem.AccountReceivable = objMdlItem.QuotePrice * objMdlItem.Quantity;
            objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
            // Gift lines record the whole difference as both discount and promotion money, then
            // adjust their promotion record and return early. They skip the scene, VIP and card
            // recomputation and the final EffaceMoney step.
            if (objMdlItem.IsLargess)
            {
                objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
                objMdlItem.SalesPromotionMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
                // LargessType below 3 is tracked through ModelLargess records and 3 or above
                // through ModelGiftToken records, both looked up by the line's LargessID.
                if (objMdlItem.LargessType < 3)
                {
                    ModelLargess lobjMdlLargess = objMdlItem.ItemData.ReadLargesses(objMdlItem.LargessID);
                    //把以前的非权重赠品还回去再修改
                    lobjMdlLargess.LargessCount = -oldQuantity;
                    lobjMdlLargess.LargessCount = objMdlItem.Quantity;
                    // The changed record is handed to ItemData through UpdateLargess before Update
                    // writes the row. SetGiftTokenInsert is called only when SetLargessInsert
                    // returns false.
                    objMdlItem.ItemData.UpdateLargess = lobjMdlLargess;
                    objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
                    if (!objMdlItem.ItemData.SetLargessInsert())
                    {
                        objMdlItem.ItemData.SetGiftTokenInsert();
                    }
                }
                else
                {
                    ModelGiftToken lobjMdlGiftToken = objMdlItem.ItemData.ReadGiftToken(objMdlItem.LargessID);
                    //把以前的权重赠品还回去再修改
                    lobjMdlGiftToken.GiftTokenCount = -oldQuantity;
                    lobjMdlGiftToken.GiftTokenCount = objMdlItem.Quantity;
                    // The token record is passed through UpdateGiftToken before the row update and
                    // SetGiftTokenInsert, matching the order used for ordinary gifts.
                    objMdlItem.ItemData.UpdateGiftToken = lobjMdlGiftToken;
                    objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
                    objMdlItem.ItemData.SetGiftTokenInsert();
                }
                // Returns true whatever the insert calls reported.
                return true;
            }
            if (objMdlItem.IsSceneDiscount)
            {
                // Scene money is receivable minus receivable × rate / 100, so 30 at rate 90 gives
                // 3.
                objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.AccountReceivable * objMdlItem.SceneDiscountRate / 100.00;
            }
            // VIP money is only recomputed for positive quantities. Zero and return lines keep
            // whatever VipDiscountMoney already held.
            if (objMdlItem.ModelVIP.IsVIP && objMdlItem.Quantity > 0.00)
            {
                // The difference between list value and the VIP price total, for example 30 − 3 ×
                // 9 = 3.
                objMdlItem.ModelVIP.VipDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.Quantity * objMdlItem.ModelVIP.VIPUnitPrice;
            }
            if (objMdlItem.IsDiscountCard)
            {
                // Card money is computed the same way as the scene money, but with
                // DiscountCardRate.
                objMdlItem.DiscountCardMoney = objMdlItem.AccountReceivable - objMdlItem.AccountReceivable * objMdlItem.DiscountCardRate / 100.00;
            }
            // The card-type total is VIP money plus card money. These may come from this call or
            // stay from earlier when their flags are off.
            objMdlItem.CardTypeDisMoney = objMdlItem.ModelVIP.VipDiscountMoney + objMdlItem.DiscountCardMoney;
            // A zero receivable (zero quantity or zero quote price) would leave nothing to relate
            // the card money to, so the rate is set straight to 100.
            if (objMdlItem.AccountReceivable == 0.00)
            {
                objMdlItem.CardTypeDisRate = 100;
            }
            else
            {
                objMdlItem.CardTypeDisRate = ItemData.Mod(objMdlItem.CardTypeDisMoney, objMdlItem.AccountReceivable) * 100.00;
            }
            // The model is written back into ItemData at RowIndex before ItemDiscountFor, so
            // discount reapplication works on the updated row.
            objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
            EffaceMoney objEffaceMoney = new EffaceMoney();
            objEffaceMoney.ItemDiscountFor(ref objMdlItem);
            return true;
        }
        /// <summary>
        /// 商品折扣操作
        /// </summary>
        /// <param name="objMdlItem">商品模型编辑</param>
        /// <param name="objMdlDisInfo">页面</param>
        public bool ItemDiscount(ref ModelItem objMdlItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            ///旧数量
            double oldQuantity = objMdlItem.Quantity;
            ///如果是保持添加入口则不需要做以下操作
            if (!objMdlDisInfo.IsSaving)
            {
                // A failed check has already shown its message. Returning false here leaves the
                // item untouched and opens no dialog.
                if (!ExecuteDistinguish(ref objMdlItem, ref objMdlDisInfo))
                {
                    return false;
                }
            }
            // On success the dialog has written the new quantity, and for returns the prices too,
            // into objMdlItem. Cancelling returns false and nothing is recomputed.
            if (!GetModifyQuantityData(ref objMdlItem, objMdlDisInfo))
            {
                return false;
            }
            // oldQuantity was captured before the dialog changed Quantity, so both old and new
            // amounts reach the gift counter update.
            return ModifyQuantityDirectly(ref objMdlItem, ref objMdlDisInfo, oldQuantity, objMdlItem.Quantity);//重新计算折扣
        }
        /// <summary>
        /// 对商品做活动之前的折扣操作
        /// </summary>
        /// <param name="objMdlItem">商品模型编辑</param>
        public bool DoItemDiscount(ref ModelItem objMdlItem)
        {
            // The quantity is read before CancelDiscountFor runs, to feed the gift counter update
            // below.
            double oldQuantity = objMdlItem.Quantity;
            EffaceMoney objEffaceMoney = new EffaceMoney();
            // Existing discounts are removed first. The same EffaceMoney instance reapplies them
            // at the end, after the fields are rebuilt.
            objEffaceMoney.CancelDiscountFor(ref objMdlItem);
            // Unlike ModifyQuantityDirectly, a negative quantity here leaves FactSellMoney and the
            // scene fields as they were.
            if (Tools.GetDblColumnValue(objMdlItem.Quantity) >= 0)
            {
                objMdlItem.FactSellMoney = objMdlItem.Quantity * objMdlItem.DisUnitPrice;
            }
            objMdlItem.AccountReceivable = objMdlItem.QuotePrice * objMdlItem.Quantity;
            objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
            // The gift handling and the discount steps below repeat ModifyQuantityDirectly's, so a
            // change to one normally belongs in both.
            if (objMdlItem.IsLargess)
            {
                objMdlItem.DiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
                objMdlItem.SalesPromotionMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
                if (objMdlItem.LargessType < 3)
                {
                    ModelLargess lobjMdlLargess = objMdlItem.ItemData.ReadLargesses(objMdlItem.LargessID);
                    //把以前的非权重赠品还回去再修改
                    lobjMdlLargess.LargessCount = -oldQuantity;
                    lobjMdlLargess.LargessCount = objMdlItem.Quantity;
                    objMdlItem.ItemData.UpdateLargess = lobjMdlLargess;
                    objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
                    if (!objMdlItem.ItemData.SetLargessInsert())
                    {
                        objMdlItem.ItemData.SetGiftTokenInsert();
                    }
                }
                else
                {
                    ModelGiftToken lobjMdlGiftToken = objMdlItem.ItemData.ReadGiftToken(objMdlItem.LargessID);
                    //把以前的权重赠品还回去再修改
                    lobjMdlGiftToken.GiftTokenCount = -oldQuantity;
                    lobjMdlGiftToken.GiftTokenCount = objMdlItem.Quantity;
                    objMdlItem.ItemData.UpdateGiftToken = lobjMdlGiftToken;
                    objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
                    objMdlItem.ItemData.SetGiftTokenInsert();
                }
                return true;
            }
            if (objMdlItem.IsSceneDiscount)
            {
                objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.AccountReceivable * objMdlItem.SceneDiscountRate / 100.00;
            }
            if (objMdlItem.ModelVIP.IsVIP && objMdlItem.Quantity > 0.00)
            {
                objMdlItem.ModelVIP.VipDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.Quantity * objMdlItem.ModelVIP.VIPUnitPrice;
            }
            if (objMdlItem.IsDiscountCard)
            {
                objMdlItem.DiscountCardMoney = objMdlItem.AccountReceivable - objMdlItem.AccountReceivable * objMdlItem.DiscountCardRate / 100.00;
            }
            objMdlItem.CardTypeDisMoney = objMdlItem.ModelVIP.VipDiscountMoney + objMdlItem.DiscountCardMoney;
            if (objMdlItem.AccountReceivable == 0.00)
            {
                objMdlItem.CardTypeDisRate = 100;
            }
            else
            {
                objMdlItem.CardTypeDisRate = ItemData.Mod(objMdlItem.CardTypeDisMoney, objMdlItem.AccountReceivable) * 100.00;
            }
            objMdlItem.ItemData.Update(objMdlItem, objMdlItem.RowIndex);
            // Reapplies item discounts to the rebuilt line; CancelDiscountFor cleared them at the
            // start.
            objEffaceMoney.ItemDiscountFor(ref objMdlItem);
            return true;
        }
        /// <summary>
        /// 打中活动差异化处理
        /// </summary>
        /// <param name="objModelItem">商品模型</param>
        /// <param name="objMdlDisInfo">折扣模型</param>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // The discount-state flag and the promotion-group ID are read from the discount info's
            // node attributes. Each drives one of the checks further down.
            bool lblnIsDiscountState = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            string lstrPromotionGroupID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
            ItemData objItemData = objModelItem.ItemData;
            // PresellState 3 or 4 blocks the change with message YD0015, and 5 or 6 with YD0016.
            if (objItemData.PresellState == 4 || objItemData.PresellState == 3)
            {
                ItemData.MessageBox("预订", "YD0015");
                return false;
            }
            if (objItemData.PresellState == 5 || objItemData.PresellState == 6)
            {
                ItemData.MessageBox("预订", "YD0016");
                return false;
            }
            // An empty item list has no line to change.
            if (objModelItem.ItemData.Count.Equals(0))
            {
                ItemData.MessageBox("修改数量", "XGSL0001");
                return false;
            }
            // RowIndex equal to Count points one past the last row, so there is no item there to
            // modify.
            if (objModelItem.ItemData.Count.Equals(objModelItem.RowIndex))
            {
                ItemData.MessageBox("修改数量", "XGSL0002");
                return false;
            }
            if (objModelItem.ItemData.Count > 0)
            {
                if (objModelItem.RowIndex.Equals(objModelItem.ItemData.Count))
                {
                    ItemData.MessageBox("修改数量", "XGSL0002");
                    return false;
                }
            }
            // The quantity's sign must match the mode. A negative line is refused in sale state
            // and a positive line outside it, while zero passes both checks.
            if (objModelItem.Quantity < 0.00 && ItemData.IsSaleState)
            {
                ItemData.MessageBox("修改数量", "XGSL0003");
                return false;
            }
            if (objModelItem.Quantity > 0.00 && !ItemData.IsSaleState)
            {
                ItemData.MessageBox("修改数量", "XGSL0004");
                return false;
            }
            // A gift line without a LargessID cannot be matched to its promotion record, so it is
            // refused. The message depends on the gift kind.
            if (objModelItem.IsLargess && objModelItem.LargessID.Equals(""))//赠品
            {
                if (objModelItem.LargessType < 3)
                {
                    ItemData.MessageBox("删除商品", "SCSP0009");
                }
                else
                {
                    ItemData.MessageBox("删除商品", "SCSP0010");
                }
                return false;
            }
            // While the promotion discount state is on, only gift lines may have their quantity
            // changed.
            if (lblnIsDiscountState && !objModelItem.IsLargess)
            {
                ItemData.MessageBox("修改数量", "XGSL0010");
                return false;
            }
            // With no current promotion group, lines belonging to a group are refused. With a
            // group, lines whose group has ended are refused.
            if (lstrPromotionGroupID.Equals(""))
            {
                if (objModelItem.IsPromotionGroup)
                {
                    ItemData.MessageBox("修改数量", "XGSL0006");
                    return false;
                }
            }
            else
            {
                if (objModelItem.IsEndPromotionGroup)
                {
                    ItemData.MessageBox("修改数量", "XGSL0006");
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 获取修改数量参数
        /// </summary>
        /// <param name="objModelItem">商品模型</param>
        /// <param name="objMdlDisInfo">折扣模型</param>
        private bool GetModifyQuantityData(ref ModelItem objModelItem, ModelDiscountInfo objMdlDisInfo)
        {
            // Relies on RowIndex being a valid index into ItemData.Rows.
            DataRow drItem = objModelItem.ItemData.Rows[objModelItem.RowIndex];
            // When system parameter ManSerialNOQuantity is on and the row's fbitSerialNo column is
            // true, the quantity cannot be edited. The column's presence is checked first, so
            // tables without it pass.
            if (Tools.GetBoolSysPara("ManSerialNOQuantity") && drItem.Table.Columns.Contains("fbitSerialNo")
                && Tools.GetBoolColumnValue(drItem["fbitSerialNo"]))
            {
                ItemData.MessageBox("修改数量", "XGSL0005");
                return false;
            }
            // The branch is chosen by the current quantity. Positive opens the input box and then
            // reruns VIP discounts for the whole ItemData. Zero uses the input box in sale state
            // and the return dialog otherwise. Negative always uses the return dialog.
            if (Tools.GetDblColumnValue(objModelItem.Quantity) > 0)
            {
                if (!GetModifyQuantityParameter(ref objModelItem, objMdlDisInfo))
                {
                    return false;
                }
                VIPDiscount objVIPDiscount = new VIPDiscount();
                ItemData lobjItemData = objModelItem.ItemData;
                // The ItemData is copied into a local because a property cannot be passed as a ref
                // argument.
                objVIPDiscount.ItemDiscount(ref lobjItemData, ref objMdlDisInfo);
            }
            else if (Tools.GetDblColumnValue(objModelItem.Quantity) == 0)
            {
                if (ItemData.IsSaleState)
                {
                    if (!GetModifyQuantityParameter(ref objModelItem, objMdlDisInfo))
                    {
                        return false;
                    }
                }
                else
                {
                    if (!GetReimbursementParameter(ref objModelItem, objMdlDisInfo))
                    {
                        return false;
                    }
                }
            }
            else
            {
                if (!GetReimbursementParameter(ref objModelItem, objMdlDisInfo))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// 获取退货参数
        /// </summary>
        /// <param name="objMdlItem">商品模型</param>
        /// <param name="objMdlDisInfo">折扣模型</param>
        private bool GetReimbursementParameter(ref ModelItem objMdlItem, ModelDiscountInfo objMdlDisInfo)
        {
            XmlDocument xmldoc = new XmlDocument();
            XmlNode xn;
            StringBuilder sb = new StringBuilder();
            string sPath = Application.StartupPath;
            string sDllFile = "UFIDA.Retail.RetailReceipt.dll";
            string sType = "UFIDA.Retail.RetailReceipt.frmReimbursement";
            // The return form is loaded by reflection from the startup folder. If the type is not
            // found, CreateInstance returns null and the first use of reInput throws.
            Assembly assem = Assembly.LoadFile(sPath + "\\" + sDllFile);
            object obj;
            obj = assem.CreateInstance(sType);
            StringBuilder sbParam = new StringBuilder();
            Form reInput = (Form)obj;
            // The request is one Data element whose attributes hold the line's current values in
            // their default string form. Doubles follow the current culture, and booleans appear
            // as True or False.
            sb.Append("<Data  ");
            sb.Append(" ItemQuantity ='" + objMdlItem.Quantity + "' ");
            sb.Append(" ItemReferQuantity ='" + objMdlItem.ReferQuantity + "' ");
            sb.Append(" ItemReferPrice ='" + objMdlItem.ReferPrice + "' ");
            sb.Append(" ItemPrice ='" + objMdlItem.DisUnitPrice + "' ");
            sb.Append(" ItemMoney ='" + objMdlItem.FactSellMoney + "' ");
            sb.Append(" ItemQuotePrice='" + objMdlItem.QuotePrice + "'");
            sb.Append(" ItemMemo ='" + objMdlItem.Memo + "' ");
            sb.AppendFormat(" ItemCode='{0}' ", objMdlItem.ItemCode);
            sb.AppendFormat(" ItemName='{0}' ", objMdlItem.ItemName);
            // An empty fintSaleType sends "1" only when weighAutoChangeRow is on and the row's
            // fbitReadDigitalScale is "1". In every other case it sends an empty value, and a
            // stored sale type is passed through.
            if (Tools.GetStringColumnValue(objMdlItem.ItemRow["fintSaleType"]) == string.Empty)
            {
                if (SysPara.GetBoolean("weighAutoChangeRow"))
                {
                    if (objMdlItem.ItemRow.Table.Columns.Contains("fbitReadDigitalScale")
                        && Tools.GetStringColumnValue(objMdlItem.ItemRow["fbitReadDigitalScale"]) == "1")
                    {
                        sb.AppendFormat(" fintSaleType='{0}' ", "1");
                    }
                    else
                    {
                        sb.AppendFormat(" fintSaleType='{0}' ", string.Empty);
                    }
                }
                else
                {
                    sb.AppendFormat(" fintSaleType='{0}' ", string.Empty);
                }
            }
            else
            {
                sb.AppendFormat(" fintSaleType='{0}' ", Tools.GetStringColumnValue(objMdlItem.ItemRow["fintSaleType"]));
            }
            sb.Append(" OldSellDate ='" + objMdlItem.OldSellDate + "' ");
            sb.Append(" ItemBackNoteID ='" + objMdlItem.BackItemID + "' ");
            sb.Append(" IsSaving ='" + objMdlDisInfo.IsSaving + "' ");
            sb.Append(" IsReferData ='" + objMdlItem.IsReferData.ToString() + "'");
            // ECOrderBack is True when the current return type is ReturnType.ECOrder.
            sb.Append(" ECOrderBack ='" + (ItemData.CurReturnType == ReturnType.ECOrder) + "'> ");
            sb.Append(" </Data>");
            // Tag carries the XML into the modal form. After ShowDialog it holds the reply: an XML
            // string, or an empty string when cancelled.
            reInput.Tag = sb.ToString();
            reInput.ShowDialog();
            string strResult = (string)reInput.Tag;
            if (strResult.Equals(""))
            {
                return false;
            }
            // The reply's root must carry OldSellDate, ItemQuantity, ItemQuotePrice,
            // IsChangeMoney, ItemMemo, ItemBackNoteID and ItemMoney, plus ItemPrice in the
            // branches that read it. A missing attribute makes the indexer yield null and .Value
            // throw.
            xmldoc.LoadXml(strResult);
            xn = xmldoc.DocumentElement;
            objMdlItem.OldSellDate = Tools.GetStringColumnValue(xn.Attributes["OldSellDate"].Value);
            objMdlItem.Quantity = Tools.GetDblColumnValue(xn.Attributes["ItemQuantity"].Value);
            objMdlItem.QuotePrice = Tools.GetDblColumnValue(xn.Attributes["ItemQuotePrice"].Value);
            string IsChangeMoney = Tools.GetStringColumnValue(xn.Attributes["IsChangeMoney"].Value);
            // IsChangeMoney "True" takes ItemPrice as the discounted price directly. Otherwise a
            // line not taken from reference data uses it as both promotion and discounted price,
            // and a reference-data line keeps its prices.
            if (IsChangeMoney != null && IsChangeMoney.Equals("True"))
            {
                objMdlItem.DisUnitPrice = Tools.GetDblColumnValue(xn.Attributes["ItemPrice"].Value);
            }
            else
            {
                if (!objMdlItem.IsReferData)
                {
                    objMdlItem.SalesPromotionPrice = Tools.GetDblColumnValue(xn.Attributes["ItemPrice"].Value);
                    objMdlItem.DisUnitPrice = objMdlItem.SalesPromotionPrice;
                }
            }
            objMdlItem.Memo = Tools.GetStringColumnValue(xn.Attributes["ItemMemo"].Value);
            objMdlItem.BackItemID = Tools.GetStringColumnValue(xn.Attributes["ItemBackNoteID"].Value);
            objMdlItem.AccountReceivable = objMdlItem.QuotePrice * objMdlItem.Quantity;
            objMdlItem.FactSellMoney = objMdlItem.Quantity * objMdlItem.DisUnitPrice;
            objMdlItem.AccountReceivable = objMdlItem.QuotePrice * objMdlItem.Quantity;
            // The sale money finally comes from the dialog's ItemMoney, replacing the product
            // computed just above.
            objMdlItem.FactSellMoney = Tools.GetDblColumnValue(xn.Attributes["ItemMoney"].Value);
            objMdlItem.SceneDiscountPrice = objMdlItem.DisUnitPrice;
            // Scene money is the gap between list value and returned money. For example,
            // receivable −30 with money −27 gives −3.
            objMdlItem.SceneDiscountMoney = objMdlItem.AccountReceivable - objMdlItem.FactSellMoney;
            objMdlItem.SceneDiscountRate = ItemData.Mod(objMdlItem.DisUnitPrice, objMdlItem.QuotePrice) * 100.00;
            objMdlItem.DiscountRate = ItemData.Mod(objMdlItem.DisUnitPrice, objMdlItem.QuotePrice) * 100.00;
            Tools.GetDblColumnValue(objMdlItem.SceneDiscountRate.ToString(SysPara.FormatPrice()));
            // Only a rate of exactly 100 clears the scene-discount flag. Any other value,
            // including one off by rounding, marks the line as scene-discounted.
            if (objMdlItem.SceneDiscountRate == 100)
            {
                objMdlItem.IsSceneDiscount = false;
            }
            else
            {
                objMdlItem.IsSceneDiscount = true;
            }
            // Return lines never keep the discount card flag, so ModifyQuantityDirectly skips card
            // money for them.
            objMdlItem.IsDiscountCard = false;
            //更新明细的退单Id
            foreach (DataRow drItemRefer in objMdlItem.ItemData.Rows)
            {
                // Every row with an item ID and an empty fchrBackID receives this line's return
                // note ID, not only the current row. Rows that already have one keep it.
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(drItemRefer["fchrItemID"])) && string.IsNullOrEmpty(Tools.GetStringColumnValue(drItemRefer["fchrBackID"])))
                {
                    drItemRefer["fchrBackID"] = objMdlItem.BackItemID;
                }
            }
            return true;
        }
        /// <summary>
        /// 获取修改数量参数
        /// </summary>
        /// <param name="objMdlItem">商品模型</param>
        /// <param name="objMdlDisInfo">折扣模型</param>
        private bool GetModifyQuantityParameter(ref ModelItem objMdlItem, ModelDiscountInfo objMdlDisInfo)
        {
            XmlDocument xmldoc = new XmlDocument();

            // The input box is limited to 0 through 9.9999999999E+10 unless the gift rules below
            // lower the maximum.
            double dblMinValue = 0.00;
            double dblMaxValue = 9.9999999999E+10;
            if (objMdlItem.IsLargess)
            {
                if (objMdlItem.LargessType < 3)
                {
                    ModelLargess lobjModelLargess = new ModelLargess();
                    lobjModelLargess = objMdlItem.ItemData.ReadLargesses(objMdlItem.LargessID);
                    dblMaxValue = lobjModelLargess.LargessQuantity - lobjModelLargess.LargessCount + objMdlItem.Quantity;
                    dblMaxValue = Tools.GetDblColumnValue(dblMaxValue.ToString(SysPara.FormatQuantity()));
                }
                else
                {
                    ModelGiftToken objGiftToken = new ModelGiftToken();
                    objGiftToken = objMdlItem.ItemData.ReadGiftToken(objMdlItem.LargessID);
                    dblMaxValue = objGiftToken.GiftTokenQuantity - objGiftToken.GiftTokenCount + objMdlItem.Quantity;
                    dblMaxValue = Tools.GetDblColumnValue(dblMaxValue.ToString(SysPara.FormatQuantity()));
                }
            }
            // The first ID in the comma-separated PreferentialQuomodoIDs found in
            // hashPromotionAndPriceArea decides the maximum. A negative result from
            // GetLargessQuantity keeps the earlier limit, and the loop stops at that first match
            // either way.
            if (objMdlItem.IsLargess && !string.IsNullOrEmpty(objMdlItem.PreferentialQuomodoIDs)
                )
            {
                string promotionIdsString = objMdlItem.PreferentialQuomodoIDs;
                string[] ids = promotionIdsString.Split(',');
                foreach (string id in ids)
                {
                    if (objMdlItem.ItemData.hashPromotionAndPriceArea.ContainsKey(id))
                    {
                        double tmpMaxValue = objMdlItem.ItemData.GetLargessQuantity(id,objMdlItem.QuotePrice,objMdlItem.Quantity);
                        if (tmpMaxValue >= 0)
                        {
                            dblMaxValue = tmpMaxValue;
                        }
                        break;
                    }
                }
            }
            object obj;
            StringBuilder sb = new StringBuilder();
            string sPath = Application.StartupPath;
            string sDllFile = "UFIDA.Retail.RetailReceipt.dll";
            string sType = "UFIDA.Retail.RetailReceipt.frmInputBox";
            Assembly assem = Assembly.LoadFile(sPath + "\\" + sDllFile);
            // The input box form is created the same way as the return dialog, from the same DLL.
            obj = assem.CreateInstance(sType);
            StringBuilder sbParam = new StringBuilder();
            Form objInput = (Form)obj;
            double oldQuantity=objMdlItem.Quantity;
            // The request gives the title, current value, numeric type 'n', display format,
            // bounds, promotion IDs and sale type as attributes of one Data element.
            sb.Append("<Data Title ='数量' ");
            sb.Append(" OldValue ='" + objMdlItem.Quantity + "' ");
            sb.Append(" DataType ='n' ");
            sb.Append(" Format ='" + SysPara.FormatQuantity() + "' ");
            sb.Append(" MaxValue ='" + dblMaxValue + "' ");
            sb.Append(" MinValue ='" + dblMinValue + "' ");
            sb.Append(" PromotionPloyDetailID='" + objMdlItem.PreferentialQuomodoIDs + "' ");
            if (Tools.GetStringColumnValue(objMdlItem.ItemRow["fintSaleType"]) == string.Empty)
            {
                // An empty sale type is looked up in the item table by the row's item ID. It is
                // then written back into the row, so later calls skip the query. QuoteSql doubles
                // quotes in the ID.
                string sqlString = string.Format("select fintSaleType from item where fchritemid='{0}' ", QuoteSql(Tools.GetStringColumnValue(objMdlItem.ItemRow["fchritemid"])));
                DataTable dtSaleType = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sqlString);
                if (dtSaleType != null && dtSaleType.Rows.Count > 0)
                {
                    objMdlItem.ItemRow["fintSaleType"] = Tools.GetStringColumnValue(dtSaleType.Rows[0]["fintSaleType"]);
                }
            }
            // If the lookup also gave nothing, the same scale-based fallback as the return dialog
            // applies, under the attribute name SaleType.
            if (Tools.GetStringColumnValue(objMdlItem.ItemRow["fintSaleType"]) == string.Empty)
            {
                if (SysPara.GetBoolean("weighAutoChangeRow"))
                {
                    if (objMdlItem.ItemRow.Table.Columns.Contains("fbitReadDigitalScale")
                        && Tools.GetStringColumnValue(objMdlItem.ItemRow["fbitReadDigitalScale"]) == "1")
                    {
                        sb.AppendFormat(" SaleType='{0}' ", "1");
                    }
                    else
                    {
                        sb.AppendFormat(" SaleType='{0}' ", string.Empty);
                    }
                }
                else
                {
                    sb.AppendFormat(" SaleType='{0}' ", string.Empty);
                }
            }
            else
            {
                sb.AppendFormat(" SaleType='{0}' ", Tools.GetStringColumnValue(objMdlItem.ItemRow["fintSaleType"]));
            }
            sb.Append("> </Data>");
            objInput.Tag = sb.ToString();
            objInput.ShowDialog();
            // The reply is the entered number as text, and an empty string means the dialog was
            // cancelled.
            string strResult = (string)objInput.Tag;
            if (strResult.Equals(""))
            {
                return false;
            }
            double quantity = Tools.GetDblColumnValue(strResult);
            //验证用户输入的数量不能为0和负数
            if (Tools.GetDblColumnValue(quantity) <= 0)
            {
                ItemData.MessageBox("修改数量", "XGSL0007");
                return false;
            }
            //服务器参数IsCheckItemStocks为否，且预订状态（PresellState）非控销、非寄售、批次自动拆分为否时，检查当前商品库存是否够此次修改后的数量
            if (!Tools.GetBoolSysPara("IsCheckItemStocks") && objMdlItem.ItemData.PresellState != 1 && objMdlItem.ItemData.PresellState != 2 && objMdlItem.ItemModel != 2 && !SysPara.GetBoolean("AutoSpiltByBatch")
                && !CheckItemStocks(objMdlItem, quantity))
            {
                // CheckItemStocks has already shown its message. Stopping here leaves the quantity
                // and discounts unchanged.
                return false;
            }
            if (quantity == 0)
            {
                return false;
            }
            EffaceMoney objEffaceMoney = new EffaceMoney();
            // Discounts are cleared before the new quantity is stored; the caller rebuilds and
            // reapplies them in ModifyQuantityDirectly.
            objEffaceMoney.CancelDiscountFor(ref objMdlItem);
            objMdlItem.Quantity = quantity;
            //统计区内外的赠品修改
            if (objMdlItem.IsLargess && !string.IsNullOrEmpty(objMdlItem.PreferentialQuomodoIDs)
                )
            {
                string promotionIdsString = objMdlItem.PreferentialQuomodoIDs;
                string[] ids = promotionIdsString.Split(',');
                foreach (string id in ids)
                {
                    // Only the first ID in the price-area table is used. A decrease removes the
                    // difference from the area, and an increase or an unchanged quantity adds it.
                    // For example, 5 to 3 removes 2, while 3 to 5 adds 2.
                    if (objMdlItem.ItemData.hashPromotionAndPriceArea.ContainsKey(id))
                    {
                        //赠品在区内外，且原来不为0，属性变成为0
                        if (oldQuantity > objMdlItem.Quantity)
                        {
                            objMdlItem.ItemData.RemoveALargessPrice(id, objMdlItem.QuotePrice, oldQuantity - objMdlItem.Quantity, objMdlItem.RowIndex);
                            break;
                        }
                        //赠品在区内外，原来为0，属性变不为0
                        else
                        {
                            objMdlItem.ItemData.AddALargessPrice(id, objMdlItem.QuotePrice, objMdlItem.Quantity-oldQuantity, objMdlItem.RowIndex);
                            break;
                        }
                    }
                }
            }
            // When the DataSet holds a RetailVouchIngredient table, the first row matching this
            // line's RetailVouchDetailID receives the new quantity.
            if (objMdlItem.ItemData.DataSet != null && objMdlItem.ItemData.DataSet.Tables.Contains("RetailVouchIngredient"))
            {
                DataTable dtIngredient = objMdlItem.ItemData.DataSet.Tables["RetailVouchIngredient"];
                DataRow[] drs = dtIngredient.Select("fchrRetailVouchDetailID='" + objMdlItem.RetailVouchDetailID + "'");
                if (drs != null && drs.Length > 0)
                {
                    drs[0]["flotQuantity"] = objMdlItem.Quantity;
                }
            }
            assem = null;
            obj = null;
            objInput.Dispose();
            return true;
        }
        /// <summary>
        /// 检查修改后的商品库存是否够此次购买
        /// </summary>
        /// <param name="objMdlItem">商品实体类</param>
        /// <param name="Quantity">修改后的数量</param>
        /// <returns>bool</returns>
        private bool CheckItemStocks(ModelItem objMdlItem, double Quantity)
        {
            bool isBatch = objMdlItem.IsBatch;
            bool isValidday = objMdlItem.IsValidday;
            bool isFalse = false;
            string sItemID = objMdlItem.ItemID;
            string sItemCode = objMdlItem.ItemCode;
            string sItemName = objMdlItem.ItemName;
            string sFreeName = "";
            string sWherestr = "";
            string sPosID = objMdlItem.PosID;
            string sPosName = objMdlItem.PosName;
            string sPosStr = "";
            // The filter starts with the item ID. The query only runs for batch or shelf-life
            // items; any other item returns true without a stock check.
            sWherestr = string.Format("ItemStocks.fchrItemID='{0}'", QuoteSql(sItemID));
            if (isBatch == true || isValidday == true)
            {
                Hashtable values = objMdlItem.IsFreeItem;
                ///先遍历判断足免项
                for (int i = 1; i <= 10; i++)
                {
                    // Free items 1 to 10 are each checked. Those flagged true add a match on their
                    // fchrfree column. bool.Parse needs every fbitfreeN key to hold "True" or
                    // "False" text, or it throws.
                    isFalse = bool.Parse(values["fbitfree" + i].ToString());
                    if (isFalse == true)
                    {
                        sFreeName = "ItemStocks.fchrfree" + i.ToString();
                        sWherestr = string.Format("{0} AND {1}='{2}'", sWherestr, sFreeName, QuoteSql(Tools.GetStringColumnValue(objMdlItem.FreeItem["fchrfree" + i.ToString()])));
                    }
                }
                if (isBatch == true)
                {
                    // ISNULL on both sides lets a null batch in stock match an empty batch code on
                    // the line.
                    sWherestr = string.Format("{0} AND ISNULL(ItemStocks.fchrBatchCode,'')=ISNULL('{1}','')", sWherestr, QuoteSql(Tools.GetStringColumnValue(objMdlItem.BatchCode)));
                }
                if (isValidday == true)
                {
                    string sProduceDate = "";
                    // A valid produce date is compared as yyyy-MM-dd against the first ten
                    // characters of style 121. An empty or unparseable date matches only stock
                    // rows whose produce date is null.
                    sProduceDate = Tools.GetStringColumnValue(objMdlItem.ProduceDate);
                    if (sProduceDate != string.Empty)
                    {
                        if (Tools.IsDate(sProduceDate))
                        {
                            sProduceDate = Convert.ToDateTime(sProduceDate).ToString("yyyy-MM-dd");
                            sWherestr = string.Format("{0} AND CONVERT(VARCHAR(10),ItemStocks.fdtmProduceDate,121)='{1}'", sWherestr, sProduceDate);
                        }
                        else
                        {
                            //不是有效日期就为空吧
                            sWherestr = string.Format("{0} AND ItemStocks.fdtmProduceDate Is Null ", sWherestr);
                        }
                    }
                    else
                    {
                        sWherestr = string.Format("{0} AND ItemStocks.fdtmProduceDate Is Null ", sWherestr);
                    }
                }

                // The connection comes from system parameter SysConn, not the ConnectionString
                // used by the sale-type lookup.
                SqlConnection conn = new SqlConnection(SysPara.GetSysPara("SysConn").ToString());
                if (!string.IsNullOrEmpty(sPosID)) //按库位过滤;如果为空,按原逻辑
                {
                    sPosStr = "fchrPosID='" + QuoteSql(sPosID) + "'";
                    // ISNULL around SUM makes the query return 0 rather than null when no stock
                    // row matches.
                    sWherestr = string.Format("SELECT ISNULL(SUM(ItemStocks.flotQuantity),0) AS flotQuantity FROM ItemStocks WITH(NoLock) where {0} and {1}", sWherestr, sPosStr);
                }
                else
                {
                    sWherestr = string.Format("SELECT ISNULL(SUM(ItemStocks.flotQuantity),0) AS flotQuantity FROM ItemStocks WITH(NoLock) WHERE {0} and fchrPosID is NULL", sWherestr);
                }
                object obj = SqlAccess.ExecuteScalar(conn, CommandType.Text, sWherestr);
                string sErr = "";
                if (obj != null)
                {
                    double dblquantity = Tools.GetDblColumnValue(obj.ToString());
                    //先四舍五入再判断,增加录入的准确性
                    if (Tools.GetDblColumnValue(dblquantity.ToString(SysPara.FormatQuantity())) < Tools.GetDblColumnValue(Tools.GetDblColumnValue(Quantity).ToString(SysPara.FormatQuantity())))
                    {
                        // The text comes from resource RES_STR_INFO_0002 with item code and name.
                        // When IsPosManage is on and a position name exists, that name is prefixed
                        // in brackets.
                        sErr = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0002, sItemCode, sItemName);
                        if (SysPara.GetBoolean("IsPosManage") && !string.IsNullOrEmpty(sPosName))
                        {
                            sErr = "[" + sPosName + "]" + sErr;
                        }
                        ItemData.MessageBox("修改数量", "XGSL0012", sErr);
                        return false;
                    }
                }
                else
                {
                    // A null scalar is treated as no stock and produces the same message as a
                    // shortage.
                    sErr = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0002, sItemCode, sItemName);
                    if (SysPara.GetBoolean("IsPosManage") && !string.IsNullOrEmpty(sPosName))
                    {
                        sErr = "[" + sPosName + "]" + sErr;
                    }
                    ItemData.MessageBox("修改数量", "XGSL0012", sErr);
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// SQL字符串常量转义
        /// </summary>
        /// <param name="value">原始值</param>
        /// <returns>转义后的值</returns>
        private static string QuoteSql(string value)
        {
            // Doubling single quotes keeps a value inside a SQL string literal. Null stays null,
            // which string.Format renders as empty.
            return value == null ? null : value.Replace("'", "''");
        }
        #region 以下方法未用
        /// <summary>
        /// 商品折扣
        /// </summary>
        /// <param name="objItemData">商品集合</param>
        /// <param name="objModelDiscountInfo">促销统一模型</param>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo) { return false; }
        /// <summary>
        /// 取消商品折扣
        /// </summary>
        /// <param name="objItemData">商品集合</param>
        /// <param name="objModelDiscountInfo">促销统一模型</param>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objModelDiscountInfo) { return false; }
        /// <summary>
        /// 取消商品折扣
        /// </summary>
        /// <param name="objModelItem">商品模型</param>
        /// <param name="objModelDiscountInfo">促销统一模型</param>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objModelDiscountInfo) { return false; }
        #endregion

    }
}
