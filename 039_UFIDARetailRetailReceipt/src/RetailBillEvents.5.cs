/*
 * Two guards decide whether a named bill operation may go ahead while the retail form is in
 * pick-up-self mode or change-number mode. Each compares strCallName against a fixed set of
 * operation names. When the name matches and the form's matching flag is set, it shows a message
 * with a title and code and returns false. Otherwise it returns true. The pick-up guard also reads
 * ItemData.CurReturnType to choose between two message codes, while the change-number guard uses
 * one code per operation.
 */
using System;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Win;
using Infragistics.Win.UltraWinEditors;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Utility;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.NewComponents;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Business.Common;


namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Description of RetailBillEvents.
    /// </summary>
    public partial class RetailBillEvents
    {
        /// <summary>
        /// 判断自提是否能做指定类型的业务
        /// </summary>
        /// <param name="strCallName"></param>
        /// <returns></returns>
        private bool AllowToDoForPickUpSeft(string strCallName)
        {
            // String.Equals here is an exact, case-sensitive match, and a null strCallName throws
            // before any flag is read. Every branch needs both the name match and PickUpSelfDoing,
            // so with that flag off every name falls through to true.
            if (strCallName.Equals("VIPDiscount") && objFormRetail.PickUpSelfDoing)
            {
                // Only doReturn selects the return-specific code; any other return type gets the
                // code in the else branch.
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("VIP折扣", "VIP0033");
                }
                else
                {
                    ItemData.MessageBox("VIP折扣", "VIP0032");
                }
                // Returning right after the message stops later checks, so at most one message is
                // shown per call.
                return false;
            }
            if (strCallName.Equals("ModifyQuantity") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("修改数量", "XGSL0016");
                }
                else
                {
                    ItemData.MessageBox("修改数量", "XGSL0015");
                }
                return false;
            }
            if (strCallName.Equals("SceneDiscount") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("现场折", "XCZ0024");
                }
                else
                {
                    ItemData.MessageBox("现场折", "XCZ0023");
                }
                return false;
            }
            if (strCallName.Equals("DiscountCard") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("折扣卡", "ZKK0010");
                }
                else
                {
                    ItemData.MessageBox("折扣卡", "ZKK0009");
                }
                return false;
            }
            if (strCallName.Equals("SalesPromotion") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("促销活动", "ZXHD0028");
                }
                else
                {
                    ItemData.MessageBox("促销活动", "ZXHD0026");
                }
                return false;
            }

            // This is a separate exact match, so the "SalesPromotion" test above never catches
            // "SalesPromotionGroup".
            if (strCallName.Equals("SalesPromotionGroup") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("促销组合", "CXCH0015");
                }
                else
                {
                    ItemData.MessageBox("促销组合", "CXCH0014");
                }
                return false;
            }

            if (strCallName.Equals("ModifyUnitPrice") && objFormRetail.PickUpSelfDoing)
            {
                if (ItemData.CurReturnType == ReturnType.doReturn)
                {
                    ItemData.MessageBox("零售价", "LSJ0018");
                }
                else
                {
                    ItemData.MessageBox("零售价", "LSJ0015");
                }
                return false;
            }

            // Seven names are blocked in pick-up mode. Any other name returns true even while
            // PickUpSelfDoing is set. Example: "VIPDiscount" with PickUpSelfDoing false also
            // reaches this line and returns true.
            return true;
        }
        /// <summary>
        /// 换单后不可操作的事件
        /// </summary>
        /// <param name="strCallName"></param>
        /// <returns></returns>
        private bool AllowToDoForChangeNo(string strCallName)
        {
            //现场折
            if (strCallName.Equals("SceneDiscount") && objFormRetail.ChangeNoDoing)
            {
                // This guard does not check return type: "SceneDiscount" under ChangeNoDoing
                // always shows XCZ0022, whether or not the bill is a return.
                ItemData.MessageBox("现场折", "XCZ0022");
                return false;
            }
            // 折扣卡
            if (strCallName.Equals("DiscountCard") && objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("折扣卡", "ZKK0008");
                return false;
            }
            // 活动促销
            if (strCallName.Equals("SalesPromotion") && objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("促销活动", "ZXHD0027");
                return false;
            }
            // 活动促销
            if (strCallName.Equals("SalesPromotionGroup") && objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("促销组合", "CXCH0013");
                return false;
            }

            // 换单后不允许修改数量
            if (strCallName.Equals("ModifyQuantity") && objFormRetail.ChangeNoDoing)
            {
                // Quantity and unit price are blocked here as they are in pick-up mode, each with
                // its own message code.
                ItemData.MessageBox("修改数量", "XGSL0014");
                return false;
            }
            //换单后不允许修改零售价
            if (strCallName.Equals("ModifyUnitPrice") && objFormRetail.ChangeNoDoing)
            {
                ItemData.MessageBox("零售价", "LSJ0014");
                return false;
            }

            // Only six names are blocked after a change of number. "VIPDiscount" is not among
            // them, so it returns true here even when ChangeNoDoing is set.
            return true;
        }
    }
}
