/*
 * Applies, recomputes and cancels discount-card discounts on the lines of a sale. Card state lives
 * on the "折扣卡" node of ModelDiscountInfo, and it passes between methods through that node and
 * OldDiscountRate. ItemDiscount(ModelItem) routes a cancel request to CancelDiscount, or else runs
 * ExecuteDistinguish to refuse bills in the wrong state or already carrying conflicting discounts.
 * When no card is in use, GetDiscountCardParameter lets the user pick one and stores its code and
 * rate on the node. ItemDiscount(ItemData) then applies it to every line through
 * ItemDiscountCardDiscount, which recomputes each line's money fields and writes the line back
 * into its ItemData.
 */
namespace UFIDA.Retail.Discount
{
	using System;
	using System.Windows.Forms;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Components;
	using System.Xml;
	using System.Reflection;
	/// <summary>
	/// Description of DiscountCard.
	/// </summary>
	public class DiscountCard : IDiscount
	{
		public DiscountCard()
		{
		}
		
        #region IDiscount 成员
        ///<summary>
        ///単品折扣卡折扣
        ///</summary>
        ///<param name="objModelItem"></param>
        ///<param name="objMdlDisInfo"></param>
        public bool ItemDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {        
            // Card code, new-line flag and cancel flag are all read from the node before any of
            // them is changed below.
            string strDiscountCardCode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣卡号"));//折扣卡號
            bool isNewItem = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡" , "是新商品"));//是否是新單品
            bool isCancelDiscount = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡" , "撤消折扣")); //是否是撤消折扣

            // Cancelling is handled before ExecuteDistinguish, so a card can be removed even when
            // a new card would be refused.
            if(isCancelDiscount)
            {
                return CancelDiscount(ref objModelItem, ref objMdlDisInfo);
            }

            // A newly added line with negative quantity, such as a return, cannot take a card
            // discount.
            if(isNewItem && objModelItem.Quantity < 0)
            {
                return false;//表示新添加的商品不能為負數
            }
            if(!ExecuteDistinguish(ref objModelItem, ref objMdlDisInfo))
            {
                //這里加一個對是否執行判斷的判斷
                return false;
            }
            // The new-line flag is cleared once the checks pass, so a later call sees False unless
            // the caller sets it again.
            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "是新商品", "False");
            // With no card code, or a line that is not new, the user picks a card and it is
            // applied to all lines. Otherwise only this line gets the card already in use.
            if(strDiscountCardCode.Trim().Equals("") || (!isNewItem))//說明是折扣到一個商品的時候，沒有找到現在正在使用的折扣卡
            {
                if( GetDiscountCardParameter(ref objMdlDisInfo, ref objModelItem) )//彈出折扣卡
                {
                    // The ItemData is copied to a local because the overload takes it by ref.
                    ItemData itemDataTemp = objModelItem.ItemData;
                    return ItemDiscount(ref itemDataTemp, ref objMdlDisInfo);
                }
                else
                {
                    return false;
                }
            }
            else//說明已經使用折扣卡
            {
                ItemDiscountCardDiscount(ref objModelItem, ref objMdlDisInfo);
            }
            return true;
        }
        
        ///<summary>
        ///所有商品參與折扣卡
        ///</summary>
        ///<param name="objItemData"></param>
        ///<param name="objMdlDisInfo"></param>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            for (int i = 0; i < objItemData.Count; i++)
            {
                //依次循環讀單品
                ModelItem objModelItem = objItemData[i];
                ItemDiscountCardDiscount(ref objModelItem, ref objMdlDisInfo);

            }
            // The status is set True after the loop even if some lines were skipped, because the
            // per-line results are ignored.
            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣状态", "True");
            return true;
        }
        ///<summary>
        ///單品使用折扣卡進行折扣
        ///</summary>
        ///<param name="objModelItem"></param>
        ///<param name="objMdlDisInfo"></param>
        private bool ItemDiscountCardDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            string strv = Tools.GetStringColumnValue( objMdlDisInfo.GetDisNodeAttributeValue( "促销活动" , "VIP参与规则") );
            string strDiscountCardCode = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣卡号"));//折扣卡號
            bool sysDiscountCardCanBeDiscountSpecial = objMdlDisInfo.IsSysSpecicalCanBeDiscount;//單品可否享有折扣
            double disCountRate = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣率"));//折扣率
            // Lines not marked special may always take the card; special lines may only when the
            // system setting allows it.
            bool isCanBeDiscount = (!objModelItem.IsSpecial) || (objModelItem.IsSpecial && sysDiscountCardCanBeDiscountSpecial);
            bool isdiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));//主商品是否被折扣卡折扣了
            bool isPromotionDone = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            bool isVipDiscountStatus = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            //如果不可參與折扣卡折扣，直接中斷
            if(!objModelItem.IsCanBeDiscountCard)
            {
                // Lines flagged as not eligible for cards are left untouched.
                return false;
            }
            // Lines with zero or negative quantity are left unchanged, yet the method still
            // returns true for them.
            if(isCanBeDiscount && (objModelItem.Quantity > 0))//這里處理退款的單品不能折扣
            {
                //對單品的主數量進行判斷，首先是對單品
                if (!isPromotionDone && !isVipDiscountStatus)
                {
                    // With no promotion and no VIP discount applied, the card works from the
                    // quoted price together with the VIP rate. Example: QuotePrice 100, Quantity
                    // 2, VipDiscountRate 100 and card rate 90 give AccountReceivable 200 and
                    // FactSellMoney 100*100/100*0.9*2 = 180, so DiscountMoney is 20.
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                    objModelItem.DiscountCardCode = strDiscountCardCode;				//折扣卡號
                    objModelItem.IsDiscountCard = true;
                    //對實際完成價格計算
                    objModelItem.FactSellMoney = objModelItem.QuotePrice * objModelItem.ModelVIP.VipDiscountRate / 100 * (disCountRate / 100) * objModelItem.Quantity;
                    //單行的
                    objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                    objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
                    // The card's share excludes the VIP money, so VIP and card amounts stay
                    // separate; CardTypeDisMoney then adds them back together.
                    objModelItem.DiscountCardMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney - objModelItem.ModelVIP.VipDiscountMoney;
                    objModelItem.DiscountCardRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.DiscountCardMoney, objModelItem.AccountReceivable) * 100;
                    objModelItem.CardTypeDisMoney = objModelItem.ModelVIP.VipDiscountMoney + objModelItem.DiscountCardMoney;
                    objModelItem.CardTypeDisRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.CardTypeDisMoney, objModelItem.AccountReceivable) * 100;
                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                    objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                }
                else//修改活動後，在VIP后，折扣卡那不能防止死循環，先把折扣卡折扣率除掉
                {
                    if (objModelItem.IsDiscountCard)
                    {
                        // The same card is already on this line, so it is left as it is rather
                        // than discounted a second time.
                        if (objModelItem.DiscountCardCode == strDiscountCardCode)
                        {
                            return true;
                        }
                        else if (!(string.IsNullOrEmpty(objModelItem.DiscountCardCode)))
                        {
                            // A different card was applied before, so its rate is divided back out
                            // using OldDiscountRate, saved when the new card was picked. Example:
                            // DisUnitPrice 90 with an old rate of 90 becomes 90*100/90 = 100.
                            objModelItem.DisUnitPrice = objModelItem.DisUnitPrice * 100 / objMdlDisInfo.OldDiscountRate;
                        }
                    }
                    // In this branch the base is the current discounted unit price rather than the
                    // quoted price, so the card stacks on top of the promotion or VIP price.
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.DisUnitPrice;
                    objModelItem.DiscountCardCode = strDiscountCardCode;                //折扣卡號
                    objModelItem.IsDiscountCard = true;
                    //对实际完成价格计算
                    if (strv == UFIDA_Retail_Discount.RES_STR_INFO_0033)//VIP优先
                    {
                        // Example: DisUnitPrice 80, card rate 90 and Quantity 2 give
                        // AccountReceivable 160 and FactSellMoney 144, so DiscountMoney is 16.
                        objModelItem.FactSellMoney = objModelItem.DisUnitPrice * (disCountRate / 100) * objModelItem.Quantity;
                    }
                    else
                    {
                        objModelItem.FactSellMoney = objModelItem.DisUnitPrice * (disCountRate / 100) * objModelItem.Quantity;
                    }
                    //单行的
                    objModelItem.DisUnitPrice = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.Quantity);
                    objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
                    if (strv == UFIDA_Retail_Discount.RES_STR_INFO_0033)//VIP优先
                    {
                        objModelItem.DiscountCardMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                    }
                    else
                    {
                        objModelItem.DiscountCardMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                    }
                    objModelItem.DiscountCardRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.DiscountCardMoney, objModelItem.AccountReceivable) * 100;
                    if (strv == UFIDA_Retail_Discount.RES_STR_INFO_0033)//VIP优先
                    {
                        // Under VIP priority the card-type money is the card's own amount;
                        // otherwise it is the VIP discount money.
                        objModelItem.CardTypeDisMoney = objModelItem.DiscountCardMoney;
                    }
                    else
                    {
                        objModelItem.CardTypeDisMoney = objModelItem.ModelVIP.VipDiscountMoney;
                    }
                    objModelItem.CardTypeDisRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.CardTypeDisMoney, objModelItem.AccountReceivable) * 100;
                    // When a promotion has run, its price in SalesPromotionPrice is kept instead
                    // of being replaced with the card price.
                    if (!isPromotionDone)
                    {
                        objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;
                    }
                    objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                }	
                //同時對這個Item進行更新
                objModelItem.ItemData.Update(objModelItem, objModelItem.RowIndex);
            }
            // Reaching here means the line was handled or needed no change.
            return true;
        }
        #region 執行判斷
        // <summary>
        ///如果是其它折扣在用的，這里判斷並執行促銷和VIP判斷
        // </summary>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            //判斷優先級別
            bool isDistinguishJudge = false;//促銷狀態判斷返回
            // Each flag below comes from the "折扣状态" attribute of a different discount node.
            bool isLocalDiscount = false;//是否已經現場折扣把
            bool isGroupDone = false;//是否已經進行組合判斷
            //促銷
            isDistinguishJudge = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            //現場折扣
            isLocalDiscount = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
            //判斷組合
            isGroupDone = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));
            ItemData itemData = objModelItem.ItemData;
            #region 預訂部分
            // Pre-sale lines already picked up, fully or in part, cannot be discounted.
            if (itemData.PresellState == (int)PresellState.TheyPicked || itemData.PresellState == (int)PresellState.TheyPartial)
            {//已取單的商品或者部分已取的商品
                ItemData.MessageBox("预订", "YD0017");//已取的單品不能進行折扣
                return false;
            }
            //單品是已交款但未取的預訂單品不允許折扣
            if (itemData.PresellState == (int)PresellState.TheyNotPick || itemData.PresellState == (int)PresellState.TheyNotPickPartial)
            {
                ItemData.MessageBox("预订", "YD0018");//已交款，但未取的商品不能新增
                return false;
            }
            #endregion
            // IsSaleState is a static property of ItemData, checked across the bill rather than
            // for this line.
            if (!ItemData.IsSaleState)
            {
                ItemData.MessageBox("折扣卡", "ZKK0005");//提示已完结或正在当班的单据不允许进行折扣
                return false;
            }
            // An empty bill gives the card nothing to work on.
            if (itemData.Count <= 0)
            {
                ItemData.MessageBox("折扣卡", "ZKK0001");//商品为空，不能操作
                return false;
            }
            // When a promotion is applied and cards are not allowed alongside it, the promotion is
            // cancelled automatically and this card attempt is refused.
            if (isDistinguishJudge && (!objMdlDisInfo.AllowDiscountCard) && (!objMdlDisInfo.AllowDiscountCard))
            {
                SalesPromotion.AutoCancelSalePromotion(ref itemData,ref objMdlDisInfo);
                return false;
            }
            if (isGroupDone)
            {
                string strGroupID = Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));//組合ID
                // A trailing line inside an unfinished promotion group, or any group ID on the
                // node, selects the group-specific message; otherwise the general "other discount
                // applied" message is shown. Either way the card is refused.
                if ( ( (!objModelItem.ItemData.IsEndPromotionGroup(objModelItem.ItemData.Count - 1) )  && objModelItem.ItemData[objModelItem.ItemData.Count - 1].IsPromotionGroup) || (!strGroupID.Equals("")) ) //在组合的过程中自动添加下一个折扣卡
                {
                    ItemData.MessageBox("折扣卡", "ZKK0006");//折扣卡不用參與促銷組合
                }
                else
                {
                    ItemData.MessageBox("折扣卡", "ZKK0003");//提示商品已经进行其它折扣，不能进行折扣卡折扣，折扣优先级高于其它折扣
                }
                return false;
            }
            // An on-the-spot discount already applied blocks the card.
            if (isLocalDiscount)
            {
                ItemData.MessageBox("折扣卡", "ZKK0004");//商品已经进行现场折扣，不能进行折扣卡折扣
                return false;
            }
            return true;
        }
        #endregion 執行判斷
        ///<summary>
        ///獲得折扣率和折扣卡號
        ///</summary>
        ///<param name="objMdlDisInfo"></param>
        private bool GetDiscountCardParameter(ref ModelDiscountInfo objMdlDisInfo, ref ModelItem objModelItem)
        {
            // Builds the request XML for the card selection form, forcing the form to show and
            // listing up to 50 rows per page.
            XmlDocument xmlDcuInput=new XmlDocument();
			xmlDcuInput.LoadXml("<Data TemplateID='ref_discountcardenabled'  PageSize='50'  PageNumber='1' KeyValue=''></Data>");
			xmlDcuInput.DocumentElement.SetAttribute("KeyValue","");
			xmlDcuInput.DocumentElement.SetAttribute("MustShowForm","1");
			// Limits the choice to cards valid on the bill date, formatted as yyyy-MM-dd. A
			// missing start or end date is replaced by a far bound, and one is subtracted from the
			// end date in the SQL expression.
			xmlDcuInput.DocumentElement.SetAttribute("ParentCondition",
				" ('" + System.Convert.ToDateTime(objModelItem.ItemData.RepairBillDate ).ToString("yyyy-MM-dd") +
                "' between IsNull(fdtmStartDate,'1900-01-01') And (IsNull(fdtmEndDate,'9999-12-31')-1)) ");

            frmSelect frm = new frmSelect(xmlDcuInput);
            XmlElement xmlElem;
            string comValue = "";
            double strDiscountRate;
            // The form's result is read right after construction. Only OK with at least one row
            // goes on; every other outcome returns false.
            if (frm.DialogResult == DialogResult.OK)
            {
                if (frm.RowCount >= 1)
                {
                    xmlDcuInput = new XmlDocument();
                    xmlDcuInput.LoadXml(frm.ResultXml);
                    // The chosen card's code and rate are read from the selected row in the form's
                    // result XML.
                    xmlElem = (XmlElement)xmlDcuInput.DocumentElement.SelectSingleNode("fchrDiscountCardCode");
                    string stromstrDiscountCardCode = xmlElem.InnerText.Trim();
                    xmlElem = (XmlElement)xmlDcuInput.DocumentElement.SelectSingleNode("flotDiscountRate");
                    comValue = xmlElem.InnerText;
                    // A card with no rate cannot be applied.
                    if (comValue == "")
                    {
                        return false;
                    }
                    // Any exception while parsing the rate or reading the row returns false and
                    // leaves the node unchanged.
                    try
                    {
                        strDiscountRate = double.Parse(comValue);
                        // An empty card code with a valid rate returns true without storing
                        // anything on the node.
                        if (!stromstrDiscountCardCode.Equals(""))
                        {
                            bool blnSupportNo = Tools.GetBoolColumnValue(xmlDcuInput.DocumentElement.SelectSingleNode("fbitSupportNo").InnerText);
                            string strDiscountCardName = Tools.GetStringColumnValue(xmlDcuInput.DocumentElement.SelectSingleNode("fchrDiscountCardName").InnerText);
                            string strDiscountCardNo = ""; 
                            // Cards that support numbers require the user to enter one; an empty
                            // entry cancels the selection.
                            if (blnSupportNo&&!CheckDiscountCardNo(stromstrDiscountCardCode, strDiscountCardName, ref strDiscountCardNo))
                            {
                                return false;
                            }
                            // The previous rate is kept in OldDiscountRate before it is
                            // overwritten, so ItemDiscountCardDiscount can divide it back out of
                            // lines that still carry the old card.
                            double objValue = Tools.GetDblColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣率"));
                            objMdlDisInfo.OldDiscountRate = objValue;
                            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣率", strDiscountRate.ToString());
                            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣卡号", stromstrDiscountCardCode);
                            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣卡卡号", strDiscountCardNo);
                        }
                    }
                    catch { return false; }
                }
                else
                {
                    return false;
                }
          
            }
            else
            {
                return false;
            }
        
            frm.Dispose();
            return true;
        }

        /// <summary>
        /// 獲得折扣卡號
        /// </summary>
        /// <param name="strDiscountCardCode"></param>
        /// <param name="strDiscountCardName"></param>
        /// <param name="strDiscountCardNo"></param>
        /// <returns></returns>
        private bool CheckDiscountCardNo(string strDiscountCardCode,string strDiscountCardName, ref string strDiscountCardNo)
        {
            // The out value is cleared first so every return path leaves it set.
            strDiscountCardNo = "";
            object tmpForm;
            Assembly assembly;
            string strpath = Application.StartupPath;
            string sDllName = "UFIDA.Retail.RetailReceipt.dll";
            string sInputBox = "UFIDA.Retail.RetailReceipt.frmInputBox";
            string sXmlDesc = "";
            // The XML descriptor gives the input box its title, data type, and the card's code and
            // name.
            sXmlDesc = sXmlDesc + "<Data Title ='折扣卡卡号' ";
            sXmlDesc = sXmlDesc + " DataType ='s' ";
            sXmlDesc = sXmlDesc + " DiscountCardCode='" + strDiscountCardCode.ToString() + "' ";
            sXmlDesc = sXmlDesc + " DiscountCardName='" + strDiscountCardName.ToString() + "' >";
            sXmlDesc = sXmlDesc + "</Data>";

            //采用反射加载输入框
            assembly = System.Reflection.Assembly.LoadFile(strpath + "\\" + sDllName);
            tmpForm = assembly.CreateInstance(sInputBox);
            Form frmInput = (Form)tmpForm;
            // The descriptor goes in through Tag, and the entered text is read back from Tag after
            // the dialog closes.
            frmInput.Tag = sXmlDesc;
            frmInput.ShowDialog();
            string values = (string)frmInput.Tag;
            // An empty entry is treated as a cancel.
            if (!string.IsNullOrEmpty(values))
            {
                strDiscountCardNo = values;
                return true;
            }
            else
            {
                strDiscountCardNo = "";
                return false;
            }
        }

        ///<summary>
        ///撤消折扣
        ///</summary>
        ///<param name="objItemData"></param>
        ///<param name="objMdlDisInfo"></param>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {

            //主要對所有滿足折扣卡折扣的單品 
            ModelItem objModelItem = new ModelItem();//這里給個初始化
            // Only lines carrying a card are reset; their price falls back to the VIP unit price,
            // not the quoted price. Example: Quantity 2, QuotePrice 100 and VIPUnitPrice 95 give
            // AccountReceivable 200, FactSellMoney 190 and DiscountMoney 10.
            for (int i = 0; i < objItemData.Count; i++)
            {
                objModelItem = objItemData[i];
                //折扣卡的判斷
                if (objModelItem.IsDiscountCard)
                { 
                    objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;
                    //促销参与规则改成VIP优先后，折扣单价应为当VIP折扣的单价，这点为了和单品主窗体上显示的金额对上
                    objModelItem.DisUnitPrice = objModelItem.SalesPromotionPrice = objModelItem.ModelVIP.VIPUnitPrice;
                    objModelItem.FactSellMoney = objModelItem.Quantity * objModelItem.DisUnitPrice;	
                    objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney, objModelItem.AccountReceivable) * 100;
                    objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;
                    objModelItem.DiscountCardCode = "";				//折扣卡號
                    // A card rate of 100 with zero card money marks the line as having no card
                    // discount.
                    objModelItem.DiscountCardRate = 100;
                    objModelItem.DiscountCardMoney = 0.00;
                    objModelItem.IsDiscountCard = false;
                    objModelItem.CardTypeDisMoney = objModelItem.ModelVIP.VipDiscountMoney + objModelItem.DiscountCardMoney;
                    objModelItem.CardTypeDisRate = ItemData.Mod(objModelItem.AccountReceivable - objModelItem.CardTypeDisMoney, objModelItem.AccountReceivable) * 100;
                    // The loop index is used as the row position when the line is written back.
                    objModelItem.ItemData.Update(objModelItem, i);
                }
            }
            // Clearing the card node, including the cancel flag, keeps the next ItemDiscount call
            // from cancelling again.
            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣率", "");
            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣卡号", "");
            objMdlDisInfo.SetDisNodeAttributeValue("折扣卡", "折扣状态", "False");
			objMdlDisInfo.SetDisNodeAttributeValue( "折扣卡", "撤消折扣", "False" );
			objMdlDisInfo.SetDisNodeAttributeValue( "折扣卡", "折扣卡卡号", "" );
			objMdlDisInfo.IsClearMainVouchDisCardCode = true;
            return true;
        }

        ///<summary>
        ///單品撤消折扣
        ///</summary>
        ///<param name="objModelItem"></param>
        ///<param name="objMdlDisInfo"></param>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Cancelling from a single line removes the card from the whole bill, because it calls
            // the bill-wide overload.
            ItemData itemDataTemp = objModelItem.ItemData;
            return CancelDiscount(ref itemDataTemp,ref objMdlDisInfo);
        }
        #endregion
    }
}
