/*
 * Applies and cancels sales promotions on a retail bill, keeping the promotion state as attributes
 * of the 促销活动 node in ModelDiscountInfo. The item-level ItemDiscount reads the 保存执行 mode and 折扣状态
 * to decide whether to skip, cancel or reselect. It runs the ExecuteDistinguish checks and then
 * calls the bill-level ItemDiscount. That method calls BluePrintIDAccount, which trial-runs each
 * dated promotion through GetExecSalesPromotionID and then either fills the node directly or lets
 * the shared UFrmPromotionPicker form choose through SetBluePrintID. The chosen quomodo rows are
 * applied by calculators from CreatePreferentialQuomodo, and CancelDiscount rolls rows back to VIP
 * or quote prices and removes largess and gift-token rows.
 */
using System;
using System.Collections;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Xml ;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Promotion;
namespace UFIDA.Retail.Discount
{
    /// <summary>
    /// Implements IDiscount for promotions. The calculator field objPreferentialQuomodo is
    /// overwritten by each CreatePreferentialQuomodo call, so it only ever holds the calculator for
    /// the quomodo row being processed at that moment.
    /// </summary>
    public class SalesPromotion : IDiscount
    {
        /// <summary>
        /// Trial result for one promotion from GetExecSalesPromotionID. It records the promotion
        /// ID, whether any of its quomodo rows passed the trial, and the quoted, comma-joined IDs
        /// of the rows that passed.
        /// </summary>
        class MdelExePromotion
        {
            /// <summary>
            /// Becomes true as soon as one quomodo row of this promotion reports a positive 判断结果.
            /// Only promotions with this flag set are added to ExecBluePrint.MdelPromotionList.
            /// </summary>
            public bool IsPromotionCanExe = false;
            public string SelectPromotionID = "";
            /// <summary>
            /// Holds quoted IDs in the form 'Q1','Q3', with the trailing comma trimmed, ready to be
            /// placed inside an SQL IN list.
            /// </summary>
            public string ExeQuomodoIDList = "";
        }


        /// <summary>
        /// Collects the MdelExePromotion entries that passed the trial run. It also answers whether
        /// any of them is marked must-execute, and which blueprint IDs they map to.
        /// </summary>
        class ExecBluePrint
        {

            /// <summary>
            /// Latched to true by GetExecSalesPromotionID when any executable promotion has
            /// MustBeExec set. It is never reset to false afterwards, so one must-execute promotion
            /// is enough.
            /// </summary>
            public bool IsExistMustBeExec = false;


            /// <summary>
            /// True exactly when at least one promotion passed the trial. BluePrintIDAccount checks
            /// this before it reads ExecBluePrintIDList, so an empty result does not trigger any
            /// database query.
            /// </summary>
            public bool IsExistExecBluePrint
            {
                get
                {
                    bool val = false;
                    if (this.MdelPromotionList.Count > 0)
                    {
                        val = true;
                    }
                    return val;
                }
            }

            /// <summary>
            /// Queries DiscountData for each recorded promotion every time the property is read.
            /// Callers should therefore read it once and keep the result.
            /// </summary>
            public string ExecBluePrintIDList
            {
                get
                {
                    StringBuilder objStr = new StringBuilder();
                    string strSelectPromotionID = "";
                    string exeQuomodoIDList = "";

                    // This initial instance is replaced inside the loop; each iteration casts the
                    // ArrayList entry back to MdelExePromotion.
                    MdelExePromotion objMdelExePromotion = new MdelExePromotion();
                    for (int i = 0; i < this.MdelPromotionList.Count; i++)
                    {
                        objMdelExePromotion = this.MdelPromotionList[i] as MdelExePromotion;
                        strSelectPromotionID = objMdelExePromotion.SelectPromotionID;
                        exeQuomodoIDList = objMdelExePromotion.ExeQuomodoIDList;

                        // Passes the promotion ID and its quoted quomodo ID list. The first column
                        // of each returned row is taken as a blueprint ID.
                        DataTable dtBluePrintIDList =
                            DiscountData.GetBluePrintIDList(strSelectPromotionID, exeQuomodoIDList);

                        for (int k = 0; k < dtBluePrintIDList.Rows.Count; k++)
                        {
                            // Each ID is wrapped in single quotes and followed by a comma. For
                            // example, rows A1 and B2 build 'A1','B2', and the final TrimEnd turns
                            // that into 'A1','B2'. With no rows at all, the result is an empty
                            // string.
                            objStr.AppendFormat("'{0}'", dtBluePrintIDList.Rows[k][0].ToString());
                            objStr.Append(",");
                        }
                    }

                    return objStr.ToString().TrimEnd(",".ToCharArray());

                }
            }


            /// <summary>
            /// Untyped list; every entry added by GetExecSalesPromotionID is a MdelExePromotion,
            /// and ExecBluePrintIDList relies on that cast.
            /// </summary>
            public System.Collections.ArrayList MdelPromotionList = new System.Collections.ArrayList();

        }



        //买赠折溢
        private IPreferentialQuomodo objPreferentialQuomodo;
        //折
        private IPreferentialQuomodoCreate objDisRatio = new DiscounRatioCreate();
        //减
        private IPreferentialQuomodoCreate objDisMoney = new DiscounMoneyCreate();
        //赠
        private IPreferentialQuomodoCreate objLarges = new LargessCreate();


        /// <summary>
        /// Factory for the gift-token calculator, chosen in CreatePreferentialQuomodo for
        /// PromotionUnitMode.GiftToken.
        /// </summary>
        private IPreferentialQuomodoCreate objGiftToken = new GiftTokenCreate();

        /// <summary>
        /// Factory for the promotion-price calculator, chosen for PromotionUnitMode.PromotionPrice.
        /// </summary>
        private IPreferentialQuomodoCreate objPromotionPrice = new PromotionPriceCreate();

        /// <summary>
        /// Asks the operator through message ZXHD0025 and cancels only on DialogResult.Yes. The
        /// autocancel attribute is set to true only for the duration of CancelDiscount and set back
        /// to false afterwards, and 是否已取消 then records that the cancel took place.
        /// </summary>
        public static void AutoCancelSalePromotion(ref ItemData itemData, ref ModelDiscountInfo mdlDisInfo)
        {
            DialogResult dgResult = ItemData.MessageBox("促销活动", "ZXHD0025");
            if (dgResult == DialogResult.Yes)
            {
                mdlDisInfo.SetDisNodeAttributeValue("促销活动", "autocancel", "true");
                SalesPromotion objSalesPromotion=new SalesPromotion();
                // IsExecPromotion must be false before CancelDiscount runs, because CancelDiscount
                // only calls PromotionUNSelect on the shared picker when IsExecPromotion is false.
                mdlDisInfo.IsExecPromotion = false;
                objSalesPromotion.CancelDiscount(ref itemData, ref mdlDisInfo);
                mdlDisInfo.SetDisNodeAttributeValue("促销活动", "autocancel", "false");
                mdlDisInfo.SetDisNodeAttributeValue("促销活动", "是否已取消", "true");
            }
        }

        #region 带打开整单选择促销的方式的方法
        /// <summary>
        /// Resets the check-box state on the shared picker form, but only when that form instance
        /// exists.
        /// </summary>
        public static void UndoCheckBoxState()
        {
            if (UFrmPromotionPicker.objSelectPromotionPloy != null)
            {
                UFrmPromotionPicker.objSelectPromotionPloy.SetdgCheckState();
            }
        }
        #endregion






        #region 判断执行
        /// <summary>
        /// 判断执行
        /// </summary>
        /// <param name="objModelItem"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool ExecuteDistinguish(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            // Filled by CheckFreeSuccee through ref; this method only uses the boolean result.
            int intRowsServer = -1;
            bool isDiscountCard = false;
            bool isAllowOn = false;
            bool isTagetPromotion = false;
            // When execution happens at save time (SaveBefore or SaveAfter), every check below
            // stays silent, and most of them also behave differently.
            bool isSaveExc = IsSaveExecute(objMdlDisInfo);

            isDiscountCard =
                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
            isAllowOn =
                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
            isTagetPromotion =
                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));

            ItemData objItemData = objModelItem.ItemData;
            // The checks run in a fixed order and the first one that fails returns false. Sale
            // state is checked first, then presell state, quantity, discount card, promotion
            // group, on-site discount, and finally CheckFreeSuccee.
            if (!ItemData.IsSaleState && !isSaveExc)
            {
                ItemData.MessageBox("促销活动", "ZXHD0010");
                return false;
            }
            // PresellState 3 or 4 shows YD0011 and PresellState 5 or 6 shows YD0012. The message
            // is shown only outside save-time execution, but the method returns false in both
            // cases.
            if (objItemData.PresellState == 4 || objItemData.PresellState == 3)
            {
                if (!isSaveExc)
                {
                    ItemData.MessageBox("预订", "YD0011");
                }
                return false;
            }
            else if (objItemData.PresellState == 5 || objItemData.PresellState == 6)
            {
                if (!isSaveExc)
                {
                    ItemData.MessageBox("预订", "YD0012");
                }
                return false;
            }

            // Count is the number of item rows. An empty bill is rejected before any promotion
            // logic runs.
            if (objItemData.Count <= 0)//检查货品数量
            {
                if (!isSaveExc)
                {
                    ItemData.MessageBox("促销活动", "ZXHD0001");
                }
                return false;
            }
            if (isDiscountCard && (!isSaveExc))
            {
                ItemData.MessageBox("促销活动", "ZXHD0002");
                return false;
            }
            // Only applied outside save-time execution. Because of operator precedence, the
            // condition reads as (the last row is in a promotion group that is not closed) OR (a
            // 促销组合ID is already selected); either one blocks the promotion with ZXHD0013.
            if ((isTagetPromotion) && (!isSaveExc))
            {
                string strSelectPromotionID = 
                    Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID"));
                if (!objModelItem.ItemData.IsEndPromotionGroup(objModelItem.ItemData.Count - 1)
                    && objModelItem.ItemData[objModelItem.ItemData.Count - 1].IsPromotionGroup || (!strSelectPromotionID.Equals("")))
                {
                    ItemData.MessageBox("促销活动", "ZXHD0013");
                    return false;
                }
            }
            // While on-site discount is active, execution outside save time is always refused.
            // Only the non-IsExecPromotion branch shows ZXHD0004 and rebuilds the picker list. At
            // save time this block does not stop execution.
            if (isAllowOn)
            {
                if ((!isSaveExc) && (!objMdlDisInfo.IsExecPromotion))
                {

                    ItemData.MessageBox("促销活动", "ZXHD0004");

                    if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                    {
                        UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                    }
                    return false;
                }
                else if ((!isSaveExc) && (objMdlDisInfo.IsExecPromotion))
                {
                    return false;
                }
            }
            // Both branches call CheckFreeSuccee; the only difference is that the save-time flag
            // is passed through.
            if (isSaveExc)
            {
                if (!objModelItem.ItemData.CheckFreeSuccee(true, ref intRowsServer))
                {
                    return false;
                }
            }
            else
            {
                if (!objModelItem.ItemData.CheckFreeSuccee(false, ref intRowsServer))
                {
                    return false;
                }
            }

            return true;

        }
        #endregion

        #region IDiscount 成员

        #region 货品级

        /// <summary>
        /// Item-level entry point. The 保存执行 switch returns early when the current 折扣状态 already
        /// matches the requested save mode. An active promotion is cancelled and then reselected.
        /// Otherwise the node is cleared, the bill-level ItemDiscount runs, and any largess or
        /// gift-token rows it produced are inserted.
        /// </summary>
        public bool ItemDiscount(ref ModelItem objMdlItem, ref ModelDiscountInfo objMdlDisInfo)
        {


            string strBluePrintID =
                Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "方案ID"));
            string strDIsExecuteMode =
                Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "保存执行"));
            bool isDisCountStatus =
                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));

            // SaveBefore returns true when a promotion is already active, and SaveAfter returns
            // true when none is active. Any other value falls through to the full flow.
            switch (strDIsExecuteMode)
            {
                case "SaveBefore":
                    {
                        if (isDisCountStatus)
                        {
                            return true;
                        }
                        break;
                    }
                case "SaveAfter":
                    {
                        if (!isDisCountStatus)
                        {
                            return true;
                        }
                        break;
                    }
                // CheckMustBeExec only validates and never applies anything. 允许保存 records whether
                // unchecked must-execute promotions remain. 保存执行 is then reset to False, so later
                // calls go through the normal flow again.
                case "CheckMustBeExec":
                    {
                        if (UFrmPromotionPicker.objSelectPromotionPloy.CheckHasMustBeExec())
                        {
                            RetailMessageBox.ShowWarning("当前存在未勾选的必须执行的促销活动，请勾选！");
                            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "False");
                        }
                        else
                        {
                            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "True");
                        }

                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");
                        return true;
                    }
            }



            #region 打开窗体前进行判断


            // A bill with exactly one row is not processed here: the picker list is rebuilt and
            // false is returned.
            if (objMdlDisInfo.DiscountName == "SalesPromotion" && objMdlItem.ItemData.Rows.Count == 1)
            {
                if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                {
                    UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                }
                return false;

            }



            #endregion
            if (isDisCountStatus)
            {

                // At SaveAfter, an active promotion is only cancelled, and CancelDiscount's result
                // is passed back to the caller.
                if (strDIsExecuteMode.Equals("SaveAfter"))
                {
                    //取消折扣
                    if (CancelDiscount(ref objMdlItem, ref objMdlDisInfo))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }

                }
               
                //是否保存执行
                bool isSaveExc = IsSaveExecute(objMdlDisInfo);
                if (objMdlItem.ItemData.PresellState == 4 || objMdlItem.ItemData.PresellState == 3)
                {
                    if (!isSaveExc)
                    {
                        ItemData.MessageBox("预订", "YD0011");
                    }
                    return false;
                }
                else if (objMdlItem.ItemData.PresellState == 5 || objMdlItem.ItemData.PresellState == 6)
                {
                    if (!isSaveExc)
                    {
                        ItemData.MessageBox("预订", "YD0012");
                    }
                    return false;
                }
                bool IsAllowOn = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
                if (IsAllowOn)
                {
                    if (!isSaveExc)
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_Discount.RES_STR_INFO_0019);
                    }
                    return false;
                }
                // With the flag fixed at true, dialogFlag is set to Yes and the
                // cancel-and-reselect path below runs without asking ZXHD0005.
                bool isShowMessageBox = true;
                DialogResult dialogFlag;
                if (!isShowMessageBox)
                {
                    dialogFlag = ItemData.MessageBox("促销活动", "ZXHD0005");
                }
                else
                {
                    dialogFlag = DialogResult.Yes;
                }
                if (dialogFlag == DialogResult.Yes)
                {
                    if (CancelDiscount(ref objMdlItem, ref objMdlDisInfo))
                    {

                        // Setting 折扣状态 to False before the recursive call makes the nested
                        // ItemDiscount take the else branch, which clears the node and selects
                        // again. The nested call's result is ignored, and this call returns true
                        // once cancellation has succeeded.
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");

                        this.ItemDiscount(ref objMdlItem, ref objMdlDisInfo);


                        return true;
                    }
                    else
                    {
                        ItemData.MessageBox("促销活动", "ZXHD0008");
                        return false;
                    }
                }
                else
                {
                    return false;
                }
            }
            else
            {
                // Clears any stale 方案ID so that BluePrintIDAccount starts from an empty selection.
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "方案ID", "");
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");

            }

            bool flag = false;//用于判断是否能执行促销活动
            //判断执行
            if (ExecuteDistinguish(ref objMdlItem, ref objMdlDisInfo))
            {
                ItemData objItemData = objMdlItem.ItemData;
                // Runs the bill-level overload on a local reference. objMdlItem.ItemData is
                // reassigned only when that call reports success.
                flag = ItemDiscount(ref objItemData, ref objMdlDisInfo);
                if (flag)
                {
                    objMdlItem.ItemData = objItemData;
                }
            }
            else
            {
                return flag;
            }
            if (flag)
            {
                // Largess insertion takes priority over gift tokens. A gift token is inserted only
                // when no largess was added, so each call performs at most one kind of insertion.
                // Either kind resets 保存执行 to False.
                if (objMdlItem.ItemData.IsAddLargesses)
                {
                    objMdlItem.ItemData.SetLargessInsert();
                    ItemData.IsSaleState = true;
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");
                }

                if (objMdlItem.ItemData.IsAddGiftToken && (!objMdlItem.ItemData.IsAddLargesses))
                {
                    objMdlItem.ItemData.SetGiftTokenInsert();
                    ItemData.IsSaleState = true;
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");
                }
            }

            return flag;

        }

        /// <summary>
        /// Returns true for SaveBefore and SaveAfter only. Any other value, including an empty
        /// string and CheckMustBeExec, returns false.
        /// </summary>
        private bool IsSaveExecute(ModelDiscountInfo objMdlDisInfo)
        {
            string strDIsExecuteMode =
               Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "保存执行"));
            bool isExe = false;
            switch (strDIsExecuteMode)
            {
                case "SaveBefore":
                    isExe = true;
                    break;
                case "SaveAfter":
                    isExe = true;
                    break;
                default:
                    isExe = false;
                    break;
            }

            return isExe;

        }
        #endregion

        #region 单据级

        /// <summary>
        /// Bill-level application. It first picks blueprints through BluePrintIDAccount and stops
        /// with 折扣状态 False if no 方案ID was set. It then resets the rules for each selected promotion
        /// and runs every eligible quomodo row through its calculator. It returns true whenever a
        /// blueprint was present, even if nothing was applied.
        /// </summary>
        public bool ItemDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            bool isSaveExc = IsSaveExecute(objMdlDisInfo);
            //打开选择促销方案窗体，选择方案
            BluePrintIDAccount(ref objItemData, ref objMdlDisInfo);

            string strBluePrintID = objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "方案ID").ToString();

            string strSalesPromotionID = objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "活动ID").ToString();
            string strSalesPromotionName = objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "活动名称").ToString();
            string strSalesPromotionTitle = objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "活动主题").ToString();
            string strBluePrintName = objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "活动主题").ToString();

            if (strBluePrintID.Trim().Equals(""))
            {
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");
                return false;
            }

            ModelPreferentialQuomodo objMdlQuomodo = new ModelPreferentialQuomodo();
            // Loads the quomodo rows for the chosen blueprint ID or IDs, limited to the bill date.
            DataTable dtQuomodo = DiscountData.GetDisQuomodoListByBluePrintID
                (strBluePrintID, objItemData.RepairBillDate);

            int intQuomodoMode = 0;

            objMdlQuomodo.SalesPromotionID = strSalesPromotionID;
            objMdlQuomodo.BluePrintID = strBluePrintID;

            objMdlQuomodo.SalesPromotionName = strSalesPromotionName;
            objMdlQuomodo.SalesPromotionTitle = strSalesPromotionTitle;
            objMdlQuomodo.BluePrintName = strBluePrintName;

            // 活动ID may hold several IDs joined by commas, as written by the ArrayList overload of
            // SetModelDiscountInfo. Each ID is handled separately.
            Array arrPromotionPloyID = strSalesPromotionID.Split(',');
            foreach (string item in arrPromotionPloyID)
            {
                // Single quotes are doubled so that the ID stays a valid literal inside the
                // DataTable.Select filter. Must-execute rows are reset and reverted before the
                // others.
                DataRow[] dr = dtQuomodo.Select("fchrPromotionPloyID='" + item.Replace("'", "''") + "' and fbitMustBeExec=1");
                if (dr != null && dr.Length > 0)
                {
                    // The unit order is taken from the first matching row only, and then every
                    // matching row is reverted together.
                    PromotionExecuteHelper.ResetPromotionRules((int)dr[0]["ftinPromotionUnitOrder"]);
                    PromotionExecuteHelper.RevertRowsNew(dr);
                }

                // Non-must-execute rows include rows where fbitMustBeExec is null, so every row of
                // the promotion falls into one of the two groups.
                dr = dtQuomodo.Select("fchrPromotionPloyID='" + item.Replace("'", "''") + "' and (fbitMustBeExec=0 or fbitMustBeExec is null)");
                if (dr != null && dr.Length > 0)
                {
                    PromotionExecuteHelper.ResetPromotionRules((int)dr[0]["ftinPromotionUnitOrder"]);
                    PromotionExecuteHelper.RevertRowsNew(dr);
                }
            }

            //会员折扣整单促销参与规则（注意：排除方案已经被过滤的记录）

            bool isVIPDiscount =
               Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            int BirthYear =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthYear"));
            int BirthMonth =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthMonth"));
            int BirthDay =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthDay"));
            string tmpVipConsumerID =
                Tools.GetStringColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VipConsumerID"));
            
            for (int i = 0; i < dtQuomodo.Rows.Count; i++)
            {
                // A single model object is reused: Initialize reloads it from each row before that
                // row is checked.
                objMdlQuomodo.Initialize(dtQuomodo.Rows[i]);
                //检查方案是否在使用期内
                if (!objMdlQuomodo.IsQuomodoUser(objItemData.RepairBillDate, isVIPDiscount))
                {
                    continue;
                }

                // Rows with QuomodoModeCode 1 are skipped unless the VIP card class matches and
                // MoneyCheckMustIncludeItems passes. Rows with any other mode skip this check.
                if (
                    (objMdlQuomodo.QuomodoModeCode == 1
                     ) &&
                    !(objMdlQuomodo.CheckVipCardClass(objMdlDisInfo.VIPCardClassID)
                      && objMdlQuomodo.MoneyCheckMustIncludeItems(ref objItemData, false)))
                {
                    continue;
                }
                //此部分程序是为了处理，在搜索会员结果下，如果进行生日折扣的转单，那么，数据行因为参与规则为VIP参与规则，
                //所以无法参与转单生日的会员促销，此处强制设置为生日后，生日折扣无法进行检查，可以强制执行
                if (objMdlQuomodo.CheckVIPBirth(objItemData.RepairBillDate, BirthYear, BirthMonth, BirthDay))
                {
                    intQuomodoMode =
                        (int)(objMdlQuomodo.QuomodoModeCode);
                    // The calculator is created from the row's mode code and applies its effect
                    // directly to objItemData and the discount node.
                    objPreferentialQuomodo = CreatePreferentialQuomodo(intQuomodoMode);
                    objPreferentialQuomodo.ItemAccount(ref objItemData, ref objMdlDisInfo, objMdlQuomodo);
                }
            }

            // Runs after every row has been applied, so discount money is recalculated once over
            // the whole bill.
            Utility.AllResetDiscountMoney(objItemData, objMdlDisInfo);

            #region 该语句用于当前可执行方式列表中不包含选择方案，则取消折扣
            bool isDisCountStatus =
                Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            // A calculator that applied a promotion leaves 折扣状态 true. If it is still false and
            // this is not save-time execution, the operator sees ZXHD0009 and the picker list is
            // rebuilt.
            if (!isDisCountStatus && (!isSaveExc))
            {
                ItemData.MessageBox("促销活动", "ZXHD0009");
                if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                {
                    UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                }
            }
            #endregion

            return true;

        }
        #region 废弃代码 冒泡排序
        /// <summary>
        /// Reorders rows in place. For each row whose ftinPromotionUnitMode resolves to a discount,
        /// it scans the later rows and swaps entire ItemArrays whenever CompareTo returns less than
        /// zero. After a swap, j follows the moved row to position x.
        /// </summary>
        private void Sort(DataTable dt)
        {
            if (dt != null)
            {
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    PreferentialQuomodo prefer = PromotionExecuteHelper.GetDiscount((int)dt.Rows[i]["ftinPromotionUnitMode"]);
                    if (prefer != null)
                    {
                        //冒泡排序，把数据集中满足条件的排列在一起
                        int j = i;
                        if (j + 1 <= dt.Rows.Count - 1)
                        {
                            //冒泡查找
                            for (int x = j + 1; x < dt.Rows.Count; x++)
                            {
                                PreferentialQuomodo xDiscount = PromotionExecuteHelper.GetDiscount((int)dt.Rows[x]["ftinPromotionUnitMode"]);
                                if (prefer.CompareTo(xDiscount) < 0)
                                {
                                    object[] before = dt.Rows[j].ItemArray;
                                    object[] after = dt.Rows[x].ItemArray;
                                    dt.Rows[j].ItemArray = after;
                                    dt.Rows[x].ItemArray = before;

                                    //交换后，当前j对应的值应为交换前x对应的值
                                    j = x;
                                }
                            }
                        }
                    }
                }
            }

        }
        #endregion

        //根据固定规则，判断创建哪个类
        private IPreferentialQuomodo CreatePreferentialQuomodo(int intQuomodoMode)
        {
            // Turns the stored integer into PromotionUnitMode before the switch. Each recognised
            // mode asks its factory for a calculator.
            PromotionUnitMode eQuomodoMode = PromotionPloyManager.GetPromotionUnitMode(intQuomodoMode);
            switch(eQuomodoMode)
            {
            case PromotionUnitMode.PromotionPrice: //促销价
                objPreferentialQuomodo = objPromotionPrice.CreatePreferentialQuomodo();
                break;
            case PromotionUnitMode.DisRatio: //打折
                    objPreferentialQuomodo = objDisRatio.CreatePreferentialQuomodo();
                    break; 
            case PromotionUnitMode.DisMoney: //降价
                    objPreferentialQuomodo = objDisMoney.CreatePreferentialQuomodo();
                    break; 
            case PromotionUnitMode.GiveItems: // 赠送
                    objPreferentialQuomodo = objLarges.CreatePreferentialQuomodo();
                    break; 
            case PromotionUnitMode.GiftToken: //送礼券
                    objPreferentialQuomodo = objGiftToken.CreatePreferentialQuomodo();
                    break; 
                // For a mode that is not listed, the field keeps whatever it held before, so the
                // previous calculator is returned, or null if none has been created yet.
                default:
                    break;
            }

            return objPreferentialQuomodo;
        }

        /// <summary>
        /// Loads the dated promotion list XML in the same way as BluePrintIDAccount. It then uses
        /// strSelectPromitonID for the save-time restrictions and builds a fchrPromotionPloyID IN
        /// condition for the picker.
        /// </summary>
        private bool BluePrintIDAccount871Sp1(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            XmlDocument xmlPanSalesPromotionList = new XmlDocument();
            string strSalesPromotionIDList =
                DiscountData.GetSalesPromotionIDList(objItemData.RepairBillDate);
            xmlPanSalesPromotionList.LoadXml(strSalesPromotionIDList);
            XmlNode savedSalesPromotionAttrListNode = xmlPanSalesPromotionList.DocumentElement;
            XmlNodeList xmlSalesPromotionIDList = savedSalesPromotionAttrListNode.ChildNodes;

            string strBluePrintIDList = "";
            string strSelectPromitonID = "";
            DataTable dtBluePrintIDList = new DataTable();
            ModelPreferentialQuomodo objMdlPreferentialQuomodo = new ModelPreferentialQuomodo();

            bool isSaveExc = IsSaveExecute(objMdlDisInfo);
            if (strBluePrintIDList.Equals(""))
            {
                if (!isSaveExc)
                {
                    ItemData.MessageBox("促销活动", "ZXHD0009");
                    if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                    {
                        UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                    }
                }
                return false;
            }

            if (isSaveExc && strSelectPromitonID == string.Empty)
            {
                return false;
            }


            DataTable tbl = new DataTable();



            #region 只允许整单促销参加
            if (strSelectPromitonID != string.Empty)
            {
                if (isSaveExc)
                {
                    bool isVIPDiscount =
                    Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
                    bool isAllowOn =
                        Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
                    bool isTagPromition =
                        Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));             
                    if (isVIPDiscount || isAllowOn || isTagPromition)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "False");
                        return false;
                    }
                }
            }
            #endregion




            if (strSelectPromitonID != string.Empty)
            {
                strBluePrintIDList = strSelectPromitonID;
            }

            //只执行一个参与方案
            if (isSaveExc && strBluePrintIDList.Split(",".ToCharArray()).Length == 1)
            {
                dtBluePrintIDList = DiscountData.GetBluePrintIDBySalesPromotionID(strBluePrintIDList);
                if (dtBluePrintIDList.Rows.Count == 1)
                {
                    string fchrPromotionUnitGroupID = dtBluePrintIDList.Rows[0]["fchrPromotionUnitGroupID"].ToString();
                    DataTable tblSalesPromitionByFchrPromotionUnitGroupID =
                        DiscountData.GetBluePrintInfoByID(fchrPromotionUnitGroupID);
                    SetModelDiscountInfo(ref objMdlDisInfo, tblSalesPromitionByFchrPromotionUnitGroupID.Rows[0]);
                    return true;
                }
            }
            return SetBluePrintID(String.Format(" fchrPromotionPloyID in ({0})", strBluePrintIDList)
                , ref objMdlDisInfo, objItemData.RepairBillDate);
        }

        /// <summary>
        /// Chooses the blueprints to apply. It trial-runs every dated promotion and applies the
        /// save-time restrictions. When exactly one candidate exists at save time, the node is
        /// filled directly; otherwise the shared picker form is shown.
        /// </summary>
        private bool BluePrintIDAccount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            // These static collections on SelectPromotionPloy are shared with the picker. They
            // must be emptied before the trial run so that results from a previous bill are not
            // carried over.
            SelectPromotionPloy.ignorePrices.Clear();
            SelectPromotionPloy.deletes.Clear();
            SelectPromotionPloy.rateDeletes.Clear();
            SelectPromotionPloy.ignoreItemRange.Clear();
            XmlDocument xmlPanSalesPromotionList = new XmlDocument();
            string strSalesPromotionIDList =
                DiscountData.GetSalesPromotionIDList(objItemData.RepairBillDate);
            // Each child element of the returned XML carries the IDValue, MustBeExec and PriceRule
            // attributes that GetExecSalesPromotionID reads.
            xmlPanSalesPromotionList.LoadXml(strSalesPromotionIDList);
            XmlNode savedSalesPromotionAttrListNode = xmlPanSalesPromotionList.DocumentElement;
            XmlNodeList xmlSalesPromotionIDList = savedSalesPromotionAttrListNode.ChildNodes;

            string strBluePrintIDList = "";
            DataTable dtBluePrintIDList = new DataTable();
            ModelPreferentialQuomodo objMdlPreferentialQuomodo = new ModelPreferentialQuomodo();

            ExecBluePrint objExBluePrint = GetExecSalesPromotionID(ref objItemData, ref objMdlDisInfo, ref objMdlPreferentialQuomodo,
               xmlSalesPromotionIDList);

            bool isSaveExc = IsSaveExecute(objMdlDisInfo);
            // ZXHD0009 is shown only for an interactive call that was not started by
            // IsExecPromotion. In every case, no executable promotion means false is returned.
            if (!objExBluePrint.IsExistExecBluePrint)
            {
                if (!isSaveExc && !objMdlDisInfo.IsExecPromotion)
                {
                    ItemData.MessageBox("促销活动", "ZXHD0009");
                    if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                    {
                        UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                    }
                }
                return false;

            }
            // Read once into a local, because every read of the property queries the database.
            strBluePrintIDList = objExBluePrint.ExecBluePrintIDList;
            if (strBluePrintIDList.Equals(""))
            {
                if (!isSaveExc)
                {
                    ItemData.MessageBox("促销活动", "ZXHD0009");
                    if (UFrmPromotionPicker.objSelectPromotionPloy != null)
                    {
                        UFrmPromotionPicker.objSelectPromotionPloy.InitPromotionList();
                    }
                }
                return false;
            }

            // At save time only must-execute promotions are applied automatically. Without one,
            // nothing is chosen.
            if (isSaveExc && !objExBluePrint.IsExistMustBeExec)
            {
                return false;
            }

            DataTable tbl = new DataTable();


            #region 只允许整单促销参加
            // At save time, a must-execute promotion cannot be combined with an active discount
            // card, on-site discount or promotion group. 允许保存 is then set to False and selection
            // stops.
            if (objExBluePrint.IsExistMustBeExec)
            {
                if (isSaveExc)
                {
                    bool isVIPDiscount =
                    Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("折扣卡", "折扣状态"));
                    bool isAllowOn =
                        Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("现场折扣", "折扣状态"));
                    bool isTagPromition =
                        Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销组合", "折扣状态"));
                    if (isVIPDiscount || isAllowOn || isTagPromition)
                    {
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "False");
                        return false;
                    }
                }
            }
            #endregion

            //只执行一个参与方案
            if (isSaveExc && strBluePrintIDList.Split(",".ToCharArray()).Length == 1)
            {
                dtBluePrintIDList = DiscountData.GetBluePrintIDBySalesPromotionID(strBluePrintIDList);
                if (dtBluePrintIDList.Rows.Count == 1)
                {
                    string fchrPromotionUnitGroupID = dtBluePrintIDList.Rows[0]["fchrPromotionUnitGroupID"].ToString();
                    DataTable tblSalesPromitionByFchrPromotionUnitGroupID =
                        DiscountData.GetBluePrintInfoByID(fchrPromotionUnitGroupID);
                    SetModelDiscountInfo(ref objMdlDisInfo, tblSalesPromitionByFchrPromotionUnitGroupID.Rows[0]);
                    objMdlDisInfo.AllowDiscountCard = Tools.GetBoolColumnValue(
                        tblSalesPromitionByFchrPromotionUnitGroupID.Rows[0]["fbitAllowDiscountCard"]);
                    return true;
                }
            }
            // The picker receives a copy of the current rows for its preview and range filtering,
            // and the condition restricts it to the candidate group IDs.
            DataTable clonedItemData = objItemData.Copy();
            return SetBluePrintID(String.Format(" fchrPromotionUnitGroupID in ({0})", strBluePrintIDList)
                , ref objMdlDisInfo, objItemData.RepairBillDate, clonedItemData);
        }

        /// <summary>
        /// Trial-runs every promotion node in order. For each one it loads its quomodo rows,
        /// applies the same period, VIP-card and birthday filters as ItemDiscount, and runs each
        /// calculator with 是执行判断 set to True. The calculator's 判断结果 decides whether that row counts
        /// as executable.
        /// </summary>
        private ExecBluePrint GetExecSalesPromotionID(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo,
              ref ModelPreferentialQuomodo objMdlQuomodo, XmlNodeList xmlSalesPromotionIDList)
        {

            string strSalesPromotionID = "";
            bool isExistMustBeExec = false;//是否指定必须执行的行

            int intQuomodoMode = -1;
            string StrPriceRule = "";


            //预选促销
            DataTable dtQuomodo = new DataTable();

            bool flag = false;//判断是否能执行促销活动


            MdelExePromotion objExePromotion = new MdelExePromotion();


            StringBuilder strBluePrint = new StringBuilder();
            ExecBluePrint objExecBluePrint = new ExecBluePrint();

            bool isVIPDiscount =
                      Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "折扣状态"));
            int BirthYear =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthYear"));
            int BirthMonth =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthMonth"));
            int BirthDay =
                Tools.GetIntColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "BirthDay"));

            for (int j = 0; j < xmlSalesPromotionIDList.Count; j++)
            {
                strSalesPromotionID = xmlSalesPromotionIDList[j].Attributes["IDValue"].Value;
                isExistMustBeExec = Tools.GetBoolColumnValue(xmlSalesPromotionIDList[j].Attributes["MustBeExec"].Value);
                StrPriceRule = Tools.GetStringColumnValue(xmlSalesPromotionIDList[j].Attributes["PriceRule"].Value);
                // The quomodo list is loaded before the PriceRule test, so it is also fetched for
                // nodes that are then skipped.
                dtQuomodo = DiscountData.GetDisQuomodoListBySalesPromotionID(strSalesPromotionID);
                if (StrPriceRule == "")
                {
                    //如果VIP折扣的参与规则为“不参与会员价执行方式”，则不参与VIP价的判断。
                    continue;
                }
                // These two attributes are written before any calculator runs for this promotion.
                // 是执行判断 True marks the calls below as trial runs.
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "VIP参与规则", StrPriceRule);
                objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "是执行判断", "True");

                // Each promotion gets a fresh record; an earlier promotion's result never carries
                // over.
                objExePromotion = new MdelExePromotion
                {
                    SelectPromotionID = strSalesPromotionID
                };


                strBluePrint = new StringBuilder();
                for (int i = 0; i < dtQuomodo.Rows.Count; i++)
                {
                    // A new model object is created for each row and handed back to the caller
                    // through the ref parameter.
                    objMdlQuomodo = new ModelPreferentialQuomodo();
                    objMdlQuomodo.Initialize(dtQuomodo.Rows[i]);

                    //检查方案是否在使用期内
                    if (!objMdlQuomodo.IsQuomodoUser(objItemData.RepairBillDate, isVIPDiscount))
                    {
                        continue;
                    }

                    if (
                       (objMdlQuomodo.QuomodoModeCode == 1
                       ) &&
                      !(objMdlQuomodo.CheckVipCardClass(objMdlDisInfo.VIPCardClassID)
                        && objMdlQuomodo.MoneyCheckMustIncludeItems(ref objItemData, false)

                      )
                      )
                    {
                        continue;
                    }
                    //此部分程序是为了处理，在搜索会员结果下，如果进行生日折扣的转单，那么，数据行因为参与规则为VIP参与规则，
                    //所以无法参与转单生日的会员促销，此处强制设置为生日后，生日折扣无法进行检查，可以强制执行
                    if (objMdlQuomodo.CheckVIPBirth(objItemData.RepairBillDate, BirthYear, BirthMonth, BirthDay))
                    {
                        intQuomodoMode =
                            (int)(objMdlQuomodo.QuomodoModeCode);
                        objPreferentialQuomodo = CreatePreferentialQuomodo(intQuomodoMode);
                        //寻找一组方案
                        objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "判断结果", "False");

                        objPreferentialQuomodo.ItemAccount(ref objItemData, ref objMdlDisInfo, objMdlQuomodo);

                        flag = Tools.GetBoolColumnValue(objMdlDisInfo.GetDisNodeAttributeValue("促销活动", "判断结果"));

                        if (flag)
                        {
                            objExePromotion.IsPromotionCanExe = true;
                            // Passing rows are collected in quoted form, for example 'Q1','Q3',,
                            // and trimmed after the loop.
                            strBluePrint.AppendFormat("'{0}'", objMdlQuomodo.PreferentialQuomodoID);
                            strBluePrint.Append(",");
                        }


                    }

                }

                // Only promotions with at least one passing row are recorded. The must-execute
                // flag is latched only from such promotions.
                if (objExePromotion.IsPromotionCanExe)
                {
                    objExePromotion.ExeQuomodoIDList = strBluePrint.ToString().TrimEnd(",".ToCharArray());
                    objExecBluePrint.MdelPromotionList.Add(objExePromotion);

                    if (isExistMustBeExec)
                    {
                        objExecBluePrint.IsExistMustBeExec = isExistMustBeExec;
                    }
                }
            }
            return objExecBluePrint;
        }




        /// <summary>
        /// Copies a single blueprint row from the database into the 促销活动 node. 是执行判断 is set to
        /// False because this path applies the result and is not a trial run.
        /// </summary>
        private void SetModelDiscountInfo(ref ModelDiscountInfo objMdlDisInfo, DataRow objRow)
        {
            string StrPriceRule = objRow["fchrVipPriceRule"].ToString();
            string strBluePrintID = objRow["fchrPromotionUnitGroupID"].ToString();
            string strSalesPromotionID = objRow["fchrPromotionPloyID"].ToString();
            string strBluePrintName = objRow["fchrPromotionUnitGroupName"].ToString();
            string strSalesPromotionName = objRow["fchrPromotionPloyName"].ToString();
            string strSalesPromotionTitle = objRow["fchrPromotionPloyTitle"].ToString();
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "VIP参与规则", StrPriceRule);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "方案ID", strBluePrintID);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动ID", strSalesPromotionID);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "是执行判断", "False");

            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动名称", strSalesPromotionName);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动主题", strSalesPromotionTitle);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动主题", strBluePrintName);
        }

        /// <summary>
        /// Multi-selection variant. The ID, name and title lists are stored as comma-joined
        /// strings, while only one VIP price rule is stored.
        /// </summary>
        private void SetModelDiscountInfo(ref ModelDiscountInfo objMdlDisInfo, string vipPriceRule, ArrayList bluePrintID,
            ArrayList salesPromotionID, ArrayList strBluePrintName, ArrayList strSalesPromotionName, ArrayList strSalesPromotionTitle)
        {
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "VIP参与规则", vipPriceRule);
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "方案ID", ArrayToString(bluePrintID));
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动ID", ArrayToString(salesPromotionID));
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "是执行判断", "False");

            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动名称", ArrayToString(strSalesPromotionName));
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动主题", ArrayToString(strSalesPromotionTitle));
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动主题", ArrayToString(strBluePrintName));
        }

        /// <summary>
        /// Joins the items' ToString values with commas and no spaces. For example, x and y give
        /// x,y, one item gives just that item, and an empty list gives an empty string.
        /// </summary>
        private string ArrayToString(ArrayList objList)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i < objList.Count; i++)
            {
                if (i != 0)
                {
                    sb.Append(",");
                }
                sb.Append(objList[i].ToString());
            }

            return sb.ToString();

        }



        /// <summary>
        /// Variant without preview item data; the picker gets null as its ItemData.
        /// </summary>
        private bool SetBluePrintID(string strCondition, ref ModelDiscountInfo objMdlDisInfo, DateTime billDate)
        {
            return SetBluePrintID(strCondition, ref objMdlDisInfo, billDate, null);
        }

        /// <summary>
        /// 获取指定行可以执行的被选方案列表
        /// </summary>
        /// <param name="strCondition">指定行可以执行的SalesPromotionID列表</param>
        /// <param name="objMdlDisInfo"></param>
        /// <param name="billDate"></param>
        /// <param name="itemData">选方案用于预览的货品列表，不带"被选方案执行后的，明确的指定执行方式后的数据"，用于方案的适用范围的过滤-需要把那些不管是否被选中都会执行的方案的影响去掉</param>
        /// <returns></returns>
        private bool SetBluePrintID(string strCondition, ref ModelDiscountInfo objMdlDisInfo, DateTime billDate, DataTable itemData)
        {
            // The picker is a single shared static instance. Its data, date and condition must be
            // set before IniForm or IniFormAction reads them.
            UFrmPromotionPicker.objSelectPromotionPloy.ItemData = itemData;
            UFrmPromotionPicker.objSelectPromotionPloy.BillDate = billDate;
            UFrmPromotionPicker.objSelectPromotionPloy.PromotionPloyID = strCondition.Replace("'", "''");//防止方案ID有单引号的情况
            // A call started by IsExecPromotion initialises the form with the caller's
            // CallNameAction. Any other call uses the plain IniForm.
            if (objMdlDisInfo.IsExecPromotion)
            {
                UFrmPromotionPicker.objSelectPromotionPloy.IniFormAction(objMdlDisInfo.CallNameAction);
            }
            else
            {
                UFrmPromotionPicker.objSelectPromotionPloy.IniForm();
            }
            UFrmPromotionPicker.objSelectPromotionPloy.ShowIcon = false;
            UFrmPromotionPicker.objSelectPromotionPloy.ShowInTaskbar = false;
            objMdlDisInfo.AllowDiscountCard = UFrmPromotionPicker.objSelectPromotionPloy.AllowDiscountCard;

            ArrayList strBluePrintID = UFrmPromotionPicker.objSelectPromotionPloy.PromotionUnitGroupIDList;
            ArrayList strSalesPromotionID = UFrmPromotionPicker.objSelectPromotionPloy.PromotionPloyIDList;
            ArrayList strVipPriceRule = UFrmPromotionPicker.objSelectPromotionPloy.VipPriceRuleList;

            ArrayList strBluePrintName = UFrmPromotionPicker.objSelectPromotionPloy.PromotionUnitGroupNameList;
            ArrayList strSalesPromotionName = UFrmPromotionPicker.objSelectPromotionPloy.PromotionPloyNameList;
            ArrayList strSalesPromotionTitle = UFrmPromotionPicker.objSelectPromotionPloy.PromotionPloyTitleList;

            bool isSelectValue = UFrmPromotionPicker.objSelectPromotionPloy.IsSelectValueSuccee;

            // On success, the first entry of VipPriceRuleList becomes the node's VIP rule, so a
            // successful selection must return at least one entry.
            if (isSelectValue)
            {
                SetModelDiscountInfo(ref objMdlDisInfo, strVipPriceRule[0].ToString(), strBluePrintID,
                    strSalesPromotionID, strBluePrintName, strSalesPromotionName, strSalesPromotionTitle);
                return true;
            }
            else
            {
                bool isSaveExec = IsSaveExecute(objMdlDisInfo);
                // When selection fails at save time, saving is blocked and 保存执行 is reset to False,
                // so the save-time attempt ends.
                if (isSaveExec)
                {
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "允许保存", "False");
                    objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "保存执行", "False");
                }
            }

            return false;
        }
        /// <summary>
        /// Opens a new modal SelectPromotionPloy with the given condition and copies only its
        /// AllowDiscountCard back. It returns false whatever the operator chooses.
        /// </summary>
        private bool OldSetBluePrintID(string strCondition, ref ModelDiscountInfo objMdlDisInfo, DateTime billDate)
        {

            XmlDocument xmlSalesPromotionTypeList = new XmlDocument();
            SelectPromotionPloy fDisSelect = new SelectPromotionPloy();
            fDisSelect.BillDate = billDate;
            fDisSelect.PromotionPloyID = strCondition.Replace("'", "''");//防止方案ID有单引号的情况
            fDisSelect.IniForm();
            fDisSelect.ShowDialog();
            objMdlDisInfo.AllowDiscountCard = fDisSelect.AllowDiscountCard;
            return false;
        }


        /// <summary>
        /// Unwraps the ModelItem and forwards to the ItemData overload.
        /// </summary>
        public bool CancelDiscount(ref ModelItem objModelItem, ref ModelDiscountInfo objMdlDisInfo)
        {
            
            ItemData objItemData = objModelItem.ItemData;
            return CancelDiscount(ref objItemData, ref objMdlDisInfo);
        }

        /// <summary>
        /// 取消已经参与的促销
        /// </summary>
        /// <param name="objItemData"></param>
        /// <param name="objMdlDisInfo"></param>
        /// <returns></returns>
        public bool CancelDiscount(ref ItemData objItemData, ref ModelDiscountInfo objMdlDisInfo)
        {
            ModelItem objModelItem = new ModelItem();
            ArrayList largessGuidList = new ArrayList();

            // Largess and gift-token rows are removed first, so the loop below only recalculates
            // the rows that remain.
            objItemData.DeleteLargesses();
            objItemData.DeleteGiftToken();

            for (int i = 0; i < objItemData.Rows.Count; i++)
            {
                objModelItem = objItemData[i];
                if (objModelItem.IsSalesPromotion)
                {
                    // Marks the row so that the VIP price is recalculated.
                    objModelItem.ModelVIP.needRefreshPrice = true;
                    //正向计算
                       objModelItem.AccountReceivable = objModelItem.Quantity * objModelItem.QuotePrice;

                    // Example: Quantity 2, QuotePrice 50 and VIPUnitPrice 45 give
                    // AccountReceivable 100, DisUnitPrice 45, FactSellMoney 90 and a discount
                    // money of 10. If the check below reverts the price to QuotePrice,
                    // FactSellMoney becomes 100 and the discount money 0.
                    objModelItem.SalesPromotionPrice
                        = objModelItem.DisUnitPrice = objModelItem.ModelVIP.VIPUnitPrice;

                    // 如果带了零售单且按单据参与规则来判断“VIP价”，且该比单据不参与VIP会员价的计算，则抹掉计算结果
                    if (objItemData.mainRetailVouch != null && IsSelectNoVipPrice(objItemData.mainRetailVouch))
                    {
                        objModelItem.SalesPromotionPrice
                        = objModelItem.DisUnitPrice = objModelItem.QuotePrice;
                    }

                    objModelItem.FactSellMoney = objModelItem.DisUnitPrice * objModelItem.Quantity;

                    //VIP卡优惠金额
                    objModelItem.CardTypeDisMoney = objModelItem.ModelVIP.VipDiscountMoney
                        = objModelItem.DiscountMoney = objModelItem.AccountReceivable - objModelItem.FactSellMoney;

                    //VIP卡优惠折扣
                    objModelItem.CardTypeDisRate = objModelItem.ModelVIP.VipDiscountRate
                        = objModelItem.DiscountRate = ItemData.Mod(objModelItem.FactSellMoney,objModelItem.AccountReceivable)*100 ;

                    objModelItem.SalesPromotionPrice = objModelItem.DisUnitPrice;

                    // A special note stored by a promotion price is moved back into Special before
                    // PromotionPriceSpecial is cleared.
                    if (!objModelItem.PromotionPriceSpecial.Equals(""))
                    {
                        objModelItem.Special = objModelItem.PromotionPriceSpecial;
                    }

                    objModelItem.SalesPromotionMoney = 0;
                    objModelItem.PromotionPriceSpecial = "";

                    objModelItem.DiscountType = "";
                    objModelItem.DiscountTag = "";
                    objModelItem.DiscountName = "";
                    objModelItem.ItemName = objModelItem.ItemName.Replace("(促)", "");

                    objModelItem.IsSalesPromotion = false;
                    objModelItem.PreferentialQuomodoIDs = "";
                    objModelItem.SalesPromotionID = "";
                    objModelItem.BluePrintID = "";
                    // Largess rows are only recorded here and deleted after the loop, so deleting
                    // them does not shift the indexes that objItemData[i] and Update rely on.
                    if (objModelItem.IsLargess)
                    {
                        largessGuidList.Add(objModelItem.GUID);
                    }
                    objItemData.Update(objModelItem, i);
                }
            }

            for (int i = 0; i < largessGuidList.Count; i++)
            {
                objItemData.Delete(largessGuidList[i].ToString());
            }

            XmlDocument xmlDoc = new XmlDocument();
            objItemData.RefControl.RefName = "";
            objItemData.RefControl.BackText = "";
            // Resets the reference control to the barcode-for-sale template, limited to items with
            // fbitCanSale=1.
            xmlDoc.LoadXml("<Data><ShowIcon Value='true'/>"
            + "<Template Value='Ref_BarCodeForSale'/>"
            + "<ParentCondition Value=' (fbitCanSale=1) '/>"
            + "</Data>");
            objItemData.RefControl.InitControl(xmlDoc.DocumentElement);
            objItemData.RefControl.ShowIcon = true;
            objItemData.RefControl.ShowBtnClear = false;
            objItemData.RefControl.Tag = "";
            objItemData.RefControl.Focus();
            bool b = SysPara.GetBoolean("IsRetailMultiSelect");
            // When the IsRetailMultiSelect parameter is on, multi-select is enabled with a 640 by
            // 480 selection form and a 150-pixel selected panel.
            if (b)
            {
                objItemData.RefControl.MultiSelect = 1;
                objItemData.RefControl.MultiSelect = 1;
                objItemData.RefControl.SelectedPanelVisible = true;
                objItemData.RefControl.SelectFormWidth = 640;
                objItemData.RefControl.SelectFormHeight = 480;
                objItemData.RefControl.SelectedPanelHeight = 150;
            }
            objItemData.ClearCounter();

            objItemData.IsFinishedLargess = false;
            objItemData.IsMutilLargessSelect = false;

            objItemData.ItemRangeSQL = "";

            //检查是否取消联动卡下的优惠
            if (objMdlDisInfo.AllowDiscountCard)
            {
                DiscountCard objDiscountCard = new DiscountCard();
                objDiscountCard.CancelDiscount(ref objItemData, ref objMdlDisInfo);
            }

            objMdlDisInfo.IsClearMainVouchPromotionID = true;
            // For an IsExecPromotion call the picker's selection is kept. Otherwise
            // PromotionUNSelect clears it, provided the form exists.
            if (!objMdlDisInfo.IsExecPromotion && UFrmPromotionPicker.objSelectPromotionPloy != null)
            {
                UFrmPromotionPicker.objSelectPromotionPloy.PromotionUNSelect(null, null); 
            }

            // The node is cleared last, so 折扣状态 is False only after all rows and controls have
            // been reset.
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "折扣状态", "False");
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "方案ID", "");
            objMdlDisInfo.SetDisNodeAttributeValue("促销活动", "活动ID", "");
            return true;
        }
        /// <summary>
        /// 选择不可享受VIP价格判断
        /// </summary>
        /// <param name="mainRetailVouch"></param>
        /// <returns></returns>
        private bool IsSelectNoVipPrice(ModelRetailVouch mainRetailVouch)
        {
            bool isGiftToken = false;
            bool isCard = false;

            bool IsGiftToken = UFIDA.Retail.Common.SysPara.GetBoolean("IsGiftToken");
            bool SettleByVIP = UFIDA.Retail.Common.SysPara.GetBoolean("SettleByVIP");
            bool haveStyle = DiscountData.IsExistSettleStyleByGiftToken();

            //礼券
            if (IsGiftToken && !SettleByVIP)
            {
                //交易完成，可以结算
                if (haveStyle && mainRetailVouch.IsAllowGiftToken == 1)
                {
                    isGiftToken = true;
                }
            }

            //储值卡
            IsGiftToken = UFIDA.Retail.Common.SysPara.GetBoolean("IsStoredCard");
            SettleByVIP = UFIDA.Retail.Common.SysPara.GetBoolean("StoredCardAllowVIPDiscount");
            haveStyle = DiscountData.IsExistSettleStyleByCard();
            if (IsGiftToken && !SettleByVIP)
            {
                //交易完成，可以结算
                if (haveStyle && mainRetailVouch.IsAllowStoreCard == 1)
                {
                    isCard = true;
                }
            }

            return isGiftToken && isCard;
        }
        #endregion
        #endregion
    }
}
