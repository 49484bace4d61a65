/*
 * Runs commands on the retail sales screen through the shared objFormRetail form. These commands
 * change the POS of the goods rows, open the UH setting dialog, show or add VIP consumers, refresh
 * online VIP points, place the touch keyboard, show promotions, and load a store-pickup order or a
 * pickup-voucher exchange into an empty bill. Most commands first check PresellState, sale or
 * return state, the VIP and debtor fields, and the row count. On the first failed check they show
 * a message and return. Otherwise they open a modal dialog owned by the retail form, and on OK
 * they write its result into ItemData rows or the ModelRetailVouch header. IsExistReferData sets
 * the isExistReferData field, which the VIP commands read right after calling it.
 */
using System;
using System.Windows.Forms;
using System.Text;
using System.Data;
using System.Drawing;


using Microsoft.Win32;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {
        #region 变量

        /// <summary>
        /// Formats the value with the money format and converts it back. The rounded value is used
        /// only when rounding made the magnitude larger. Assuming a two-decimal format, 1.235
        /// becomes 1.24 and 1.24 is returned, while 1.234 becomes 1.23, which is smaller, so 1.234
        /// is returned unchanged.
        /// </summary>
        private decimal GetDecimal(decimal dValue)
        {
            // Math.Abs is used so that negative amounts from returns are judged by magnitude: with
            // the same format, -1.235 gives -1.24, so -1.24 is returned.
            if (System.Math.Abs(dValue) < System.Math.Abs(System.Convert.ToDecimal(dValue.ToString(SysPara.FormatMoney()))))
            {
                return System.Convert.ToDecimal(dValue.ToString(SysPara.FormatMoney()));
            }

            return dValue;
        }

        /// <summary>
        /// Tells whether the current bill is being paid with VIP points, so callers can block
        /// actions that would conflict with point deduction.
        /// </summary>
        public bool IsPointPayExecuted()
        {
            bool result = false;
            // Finds the retail form on first use by scanning the open forms and stores it in
            // objFormRetail, so later calls skip the scan. If no FormRetail is open, the field
            // stays null and the method returns false.
            if (objFormRetail == null)
            {
                foreach (Form frm in Application.OpenForms)
                {
                    if (frm is FormRetail)
                    {
                        objFormRetail = (FormRetail)frm;
                        break;
                    }
                }
            }

            if (objFormRetail != null && objFormRetail.IsSaleByVipPoint)
            {
                result = true;
            }
            else
            {
                result = false;
            }

            return result;
        }

        #endregion

        #region 修改我的零售POS机号

        /// <summary>
        /// 修改我的零售POS机号
        /// </summary>
        public void ModifyPos()
        {
            //专柜类型不为“我的零售”时，不允许修改POS机号
            if (objFormRetail.ItemData.PresellState >= 5)
            {
                // Bills with PresellState 5 or higher cannot have their POS changed.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0190);
                return;
            }
            // For PresellState 1, the POS may only be changed when the shipment store is empty or
            // is this store, compared with the StoreId system parameter.
            if (objFormRetail.ItemData.PresellState == 1 && !string.IsNullOrEmpty(objFormRetail.ItemData.ShipementStoreDefineID) && objFormRetail.ItemData.ShipementStoreDefineID != Tools.GetStringSysPara("StoreId"))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0191);
                return;
            }
            // A bill that already has a delivery warehouse keeps its POS.
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.DeliveryWHID))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0192);
                return;
            }
            // POS changes are refused while the sale is settled with VIP points, the same state
            // IsPointPayExecuted reports.
            if (objFormRetail.IsSaleByVipPoint)
            {
                ItemData.MessageBox("积分抵款", "JFDK0009");
                return;
            }

            // With no goods rows there is nothing to reassign, so the dialog is not opened.
            if (objFormRetail.ItemData.Count == 0)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0193);
                return;
            }
            // The dialog returns the chosen POS as RefID and RefName. On any result other than OK,
            // no row is touched.
            FormInputPos frmVip = new FormInputPos();
            if (frmVip.ShowDialog(objFormRetail) == DialogResult.OK)
            {
                // Every row gets the same POS ID and name. The row whose index equals
                // ItemData.Count is skipped.
                int rowIndex = 0;
                foreach (DataRow row in objFormRetail.ItemData.Rows)
                {
                    // IndexOf scans the row collection for each row, so the loop's cost grows with
                    // the square of the number of rows.
                    rowIndex = objFormRetail.ItemData.Rows.IndexOf(row);
                    if (rowIndex != objFormRetail.ItemData.Count)
                    {
                        // The columns are set on the DataRow and then pushed through
                        // ItemData.Update with the row's index, so that ItemData handles the
                        // change as well.
                        row["fchrPosID"] = frmVip.RefID;
                        row["fchrPosName"] = frmVip.RefName;
                        objFormRetail.ItemData.Update(row, rowIndex);
                    }
                }
                // Refreshes the item display once after all rows are updated, not once per row.
                objFormRetail.ShowItemInfo(false);
            }
        }
        #endregion

        #region 前台手术
        /// <summary>
        /// 前台手术类型设置
        /// </summary>
        public void SetUHSetting()
        {
            // The UH setting dialog gets the retail form, the goods data, the presell state and
            // the currently selected row. isOnlyPos follows the discount model's IsSaving flag.
            FormUHSetting usSetting = new FormUHSetting();
            usSetting.formRetail = objFormRetail;
            usSetting.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
            usSetting.itemData = objFormRetail.ItemData;
            usSetting.PresellState = objFormRetail.ItemData.PresellState;
            // RowIndex must point at an existing row; an index outside ItemData.Rows throws here
            // before the dialog opens.
            DataRow row = objFormRetail.ItemData.Rows[objFormRetail.RowIndex];
            usSetting.ParentRow = row;
            // InitForm decides whether the dialog can be shown at all. If it returns false, a
            // message is shown instead.
            if (usSetting.InitForm())
            {
                usSetting.ShowDialog(objFormRetail);
            }
            else
            {
                ItemData.MessageBox("其他项", "QTX0007");
            }
            // The bill header is rebuilt in both cases, whether the dialog was shown, cancelled or
            // refused.
            objFormRetail.SetBillHead(false);
        }

        #endregion

        #region 判断是否有关联数据

        /// <summary>
        /// 判断是否有关联数据
        /// </summary>
        public void IsExistReferData()
        {
            // Sets isExistReferData to true when any row has a negative quantity and a non-empty
            // fchrCoRetailDetailID, meaning a returned line linked to an earlier retail detail.
            // Otherwise it leaves the field as it was. A null form, null ItemData or empty row set
            // leaves it untouched.
            if (objFormRetail != null && objFormRetail.ItemData != null && objFormRetail.ItemData.Rows.Count > 0)
            {
                foreach (DataRow row in objFormRetail.ItemData.Rows)
                {
                    if (Tools.GetDblColumnValue(row["flotQuantity"]) < 0 && row["fchrCoRetailDetailID"] != DBNull.Value && row["fchrCoRetailDetailID"].ToString().Length > 0)
                    {
                        isExistReferData = true;
                        break;
                    }
                }
            }
        }

        #endregion

        #region VIP有关

        /// <summary>
        /// VIP会员信息
        /// </summary>
        public void ShowVipCusInfo()
        {
            //是否退货发生。
            IsExistReferData();
            //退货操作单据不能设置VIP信息
            if (isExistReferData)
            {
                // A bill with a linked return line cannot get VIP settings, so the message is
                // shown and the method returns.
                ItemData.MessageBox("VIP折扣", "VIP0047");
                return;
            }

            // The VIP info dialog is only used when both a VIP operator and a discount model
            // exist. Otherwise the cashier is told to pick a VIP first, and focus moves to the
            // search box.
            FormVipInfo frmVip = new FormVipInfo();
            if (objFormRetail.vipOperator != null && objFormRetail.objMdlDisInfo != null)
            {
                // When the operator already holds a VIP ID and the discount model has a consumer
                // ID, the operator's ID is replaced by the model's. This keeps the dialog on the
                // consumer the discounts were computed for.
                if (!string.IsNullOrEmpty(objFormRetail.vipOperator.VipID) && !string.IsNullOrEmpty(objFormRetail.objMdlDisInfo.VipConsumerID))
                {
                    objFormRetail.vipOperator.VipID = objFormRetail.objMdlDisInfo.VipConsumerID;
                }
                frmVip.objFormRetail = objFormRetail;
                frmVip.vipOprerate = objFormRetail.vipOperator;
                // The operator shared with the dialog is pointed back at the retail form so that
                // changes made in the dialog reach the current bill.
                frmVip.vipOprerate.FormRetail = objFormRetail;
                frmVip.itemData = objFormRetail.ItemData;
                // InitForm(true) loads the VIP data. A false result shows an exclamation instead
                // of an empty dialog.
                if (frmVip.InitForm(true))
                {
                    frmVip.ShowDialog(objFormRetail);
                }
                else
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0368);
                }
            }
            else
            {
                ItemData.MessageBox("VIP折扣", "VIP0034");
                // Select and then Focus put the caret into the VIP search text box, so the cashier
                // can type a card number straight away.
                this.FormRetail.VipSearchTxt.TextBox.TextBox.Select();
                this.FormRetail.VipSearchTxt.TextBox.TextBox.Focus();
            }

        }

        /// <summary>
        /// VIP会员资料
        /// </summary>
        public void ShowVipConsumer()
        {
            // Opens the same VIP dialog as ShowVipCusInfo, but on the consumer list tab. It does
            // no return-bill or null check first.
            FormVipInfo frmVip = new FormVipInfo();
            frmVip.objFormRetail = objFormRetail;
            frmVip.vipOprerate = objFormRetail.vipOperator;
            frmVip.itemData = objFormRetail.ItemData;
            // The tab is chosen before InitForm so the dialog opens on the list page.
            frmVip.tabVip.SelectedTab = frmVip.tabVipList;
            if (frmVip.InitForm(true))
            {
                frmVip.ShowDialog(objFormRetail);
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0369);
            }
        }

        /// <summary>
        /// VIP会员留言
        /// </summary>
        public void ShowVipMemo()
        {
            // Opens the VIP dialog on the notes tab, with the same form, operator and goods data
            // as ShowVipConsumer.
            FormVipInfo frmVip = new FormVipInfo();
            frmVip.objFormRetail = objFormRetail;
            frmVip.vipOprerate = objFormRetail.vipOperator;
            frmVip.itemData = objFormRetail.ItemData;
            frmVip.tabVip.SelectedTab = frmVip.tabVipNote;
            if (frmVip.InitForm(true))
            {
                frmVip.ShowDialog(objFormRetail);
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0370);
            }
        }

        /// <summary>
        /// 新增VIP客户
        /// </summary>
        public void AddNewVIPCustomer()
        {
            //是否退货发生。
            IsExistReferData();
            //退货操作单据不能设置VIP信息
            if (isExistReferData)
            {
                // A new VIP cannot be attached to a bill that contains linked return lines.
                ItemData.MessageBox("VIP折扣", "VIP0041");
                return;
            }
            // PresellState 3 and 4 are refused with one message, 5 and 6 with another, so each
            // state group gets its own explanation.
            if (objFormRetail.ItemData.PresellState == 4 || objFormRetail.ItemData.PresellState == 3)
            {
                ItemData.MessageBox("VIP折扣", "VIP0042");
                return;
            }
            if (objFormRetail.ItemData.PresellState == 5 || objFormRetail.ItemData.PresellState == 6)
            {
                ItemData.MessageBox("VIP折扣", "VIP0043");
                return;
            }

            // A whole-bill return, a non-sale state with EntirePaperBill, cannot get a new VIP.
            if (!ItemData.IsSaleState && ItemData.CurReturnType == ReturnType.EntirePaperBill)
            {
                ItemData.MessageBox("VIP折扣", "VIP0044");
                return;
            }
            //门店自提状态下，VIP会员相关信息改成只显示，不允许修改
            if (objFormRetail.PickUpSelfDoing)
            {
                // During store pickup the VIP data comes from the order and is display-only, so
                // adding a consumer is blocked.
                ItemData.MessageBox("VIP折扣", "VIP0046");
                return;
            }
            //判断权限
            string operatorId = SysPara.GetString("操作员ID");
            System.Text.StringBuilder strbqx = new System.Text.StringBuilder();
            // Counts Authority rows for the current operator whose menu name is RM0200. Single
            // quotes in the operator ID are doubled so the ID stays inside the SQL string literal.
            strbqx.AppendFormat("select count(fintAutoid) from  Authority  WITH(NOLOCK) where  fchrid='{0}' ", (operatorId ?? string.Empty).Replace("'", "''"));
            strbqx.Append(" and fchrmenuname in(select fchrmenuname from  Menu  WITH(NOLOCK) where fchrmenuname='RM0200');");

            // The query runs on the main connection string and reads only the first table. Both an
            // empty result and a count of zero or less show the same no-permission message.
            System.Data.DataSet ds = Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, System.Data.CommandType.Text, strbqx.ToString());
            System.Data.DataTable dt = ds.Tables[0];
            if (dt.Rows.Count > 0)
            {
                if (Tools.GetIntColumnValue(dt.Rows[0][0]) <= 0)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0384);
                    return;
                }
            }
            else
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0384);
                return;
            }
            // The modify form is opened in add mode with a title from resources. It has no owner,
            // unlike the other dialogs here.
            frmVIPConsumerInfoModify frmVIPConsumerInfoAdd = new frmVIPConsumerInfoModify();
            frmVIPConsumerInfoAdd.IsAddConsumer = true;
            frmVIPConsumerInfoAdd.Text = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0139;
            if (frmVIPConsumerInfoAdd.ShowDialog() == DialogResult.OK)
            {
                // After a successful add, the new consumer's name is put in the VIP search box and
                // the search button handler is run directly with a placeholder sender and empty
                // EventArgs. This loads the new VIP into the bill as if the cashier had clicked
                // search.
                this.FormRetail.VipSearchTxt.TextBox.TextBox.Text = frmVIPConsumerInfoAdd.ConsumerName;
                object sender = new object();
                System.EventArgs ev = new System.EventArgs();
                // Cleared before the simulated search so that the search does not show the
                // settlement message.
                IsNeedShowSettleMessage = false;
                this.FormRetail.VipSearchBtn_Click(sender, ev);
            }
            // Focus returns to the item entry control whether or not a consumer was added.
            this.FormRetail.refItem.Focus();
        }
        #endregion

        #region 线上积分抵现
        public void GetVipPoints()
        {
            // Online points are only fetched when the bill has a VIP consumer. Without one, the
            // cashier is asked to choose a member first.
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.vipConsumerID))
            {
                // A consumer without a WechatID is skipped silently, with no message.
                if (!string.IsNullOrEmpty(objFormRetail.objMdlDisInfo.WechatID))
                {
                    double dblVipPoint = 0;
                    string strErrerMsg = string.Empty;
                    // GetOnlinePoint returns 0 on success and fills the point balance by ref. Any
                    // other return shows strErrerMsg, or a generic unknown-error text when that
                    // message is empty.
                    if (VIPOnlineOperater.GetOnlinePoint(objFormRetail.objMdlDisInfo.WechatID, objFormRetail.objMdlDisInfo.VipConsumerID,
                        ref dblVipPoint, ref strErrerMsg) == 0)
                    {
                        FormVipInfo frmVip = new FormVipInfo();
                        frmVip.uLabelInfo4.ControlValue = dblVipPoint.ToString(SysPara.FormatVIPPoint());
                        // The fetched balance goes into the discount model and into the on-screen
                        // VIP point field, both formatted with the VIP point format.
                        this.FormRetail.ModelDisInfo.VipPoint = dblVipPoint;
                        objFormRetail.VIPPoint.Value = dblVipPoint.ToString(SysPara.FormatVIPPoint());
                    }
                    else
                    {
                        if (!string.IsNullOrEmpty(strErrerMsg))
                        {
                            RetailMessageBox.ShowExclamation(strErrerMsg);
                        }
                        else
                        {
                            RetailMessageBox.ShowExclamation("在线获取积分出现未知错误！");
                        }
                    }
                }
            }
            else
            {
                RetailMessageBox.ShowExclamation("请先选择会员！");
            }
        }
        #endregion

        #region 触摸屏键盘显示与关闭
        public void ShowKeyBoard()
        {
            // Nothing happens unless the IsTouchPanel system parameter is on. The last
            // OpenKeyboard argument comes from IspopVirtkeyboard.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                Point detailPoint;
                // While the row edit panel is visible, the numeric keyboard's right edge lines up
                // with the panel's right edge and its bottom touches the panel's top. For example,
                // a panel at screen (100, 600) with width 500 and a 300 by 200 keyboard puts the
                // keyboard at (300, 400).
                if (objFormRetail.RowEditPanel.Visible)
                {
                    detailPoint = objFormRetail.RowEditPanel.PointToScreen(new Point(0, 0));
                    KeyboardControl.OpenKeyboard(detailPoint.X + objFormRetail.RowEditPanel.Width
                        - KeyboardControl.GetKeyboardWidth(InputMode.Numeric)
                           , detailPoint.Y - KeyboardControl.GetKeyboardHeight(InputMode.Numeric),
                        true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                    KeyboardControl.ShowTitle();
                }
                else
                {
                    // Otherwise the keyboard sits to the left of the RetailInfo area, with its
                    // right edge at that area's left edge and its bottom 50 pixels above that
                    // area's top.
                    Point point = objFormRetail.RetailInfo.PointToScreen(new Point(0, 0));
                    KeyboardControl.OpenKeyboard(point.X - KeyboardControl.GetKeyboardWidth(InputMode.Numeric),
                        point.Y - KeyboardControl.GetKeyboardHeight(InputMode.Numeric) - 50, true, InputMode.Numeric, SysPara.GetBoolean("IspopVirtkeyboard"));
                    KeyboardControl.ShowTitle();
                }

            }
        }
        #endregion

        #region 查看最新促销

        /// <summary>
        /// 查看促销政策
        /// </summary>
        public void ViewSalesPromotion_old()
        {
            // An empty bill and a bill with no promotion ID show the same no-promotion message.
            if (objFormRetail.ItemData.Count == 0)
            {
                ItemData.MessageBox("促销活动", "ZXHD0024");
                return;
            }
            // The applied promotion IDs are read from the discount model's promotion node and may
            // be a comma-separated list.
            string strRule = Tools.GetStringColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "活动ID"));

            if (!string.IsNullOrEmpty(strRule))
            {
                System.Windows.Forms.Form frm = null;
                // Several IDs open the promotion list filtered by a WHERE clause. For example,
                // "A,B" becomes " where fchrPromotionPloyID in ('A','B')", with single quotes
                // doubled first. A single ID opens that promotion's detail form read-only.
                if (strRule.IndexOf(',') != -1)
                {
                    strRule = " where fchrPromotionPloyID in ('" + strRule.Replace("'", "''").Replace(",", "','") + "')";
                    frm = new FrmPromotionPloy(strRule);
                }
                else
                {
                    frm = new FrmPromotionPloyDetail(strRule, EditMode.View);
                }
                if (frm != null)
                {
                    frm.StartPosition = FormStartPosition.CenterParent;
                    frm.ShowDialog(objFormRetail);
                }
            }
            else
            {
                ItemData.MessageBox("促销活动", "ZXHD0024");
            }

        }
        #endregion


        #region 门店自提

        /// <summary>
        /// 门店自提
        /// </summary>
        public void PickUpSelf()
        {
            // Store pickup only starts on an empty bill, because the pickup order supplies all
            // rows. Any existing row stops it.
            if (objFormRetail.ItemData.Count > 0)
            {
                ItemData.MessageBox("门店自提", "MDZT0006");
                return;
            }
            // Each presell state pair (1–2, 3–4, 5–6) is refused with its own message code.
            if ((objFormRetail.ItemData.PresellState == 1 || objFormRetail.ItemData.PresellState == 2))
            {
                ItemData.MessageBox("门店自提", "MDZT0001");
                return;
            }
            if ((objFormRetail.ItemData.PresellState == 3 || objFormRetail.ItemData.PresellState == 4))
            {
                ItemData.MessageBox("门店自提", "MDZT0002");
                return;
            }
            if ((objFormRetail.ItemData.PresellState == 5 || objFormRetail.ItemData.PresellState == 6))
            {
                ItemData.MessageBox("门店自提", "MDZT0003");
                return;
            }
            // A bill that already has a VIP consumer or a debtor customer cannot become a pickup
            // bill.
            if (!string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.vipConsumerID))
            {
                ItemData.MessageBox("门店自提", "MDZT0005");
                return;
            }
            if (objFormRetail.ModelRetailVouch.oweCustomer != null && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.oweCustomer.OCTID))
            {
                ItemData.MessageBox("门店自提", "MDZT0007");
                return;
            }

            try
            {
                // The retail form's pre-add check runs first. If it fails, nothing is opened.
                if (!objFormRetail.CheckBeforeAddItem())
                {
                    return;
                }
                // Records whether a VIP was present before the dialog. The VIP header copy further
                // down is only done when there was none.
                bool haveVipAndTmpVIP = false;
                if (!string.IsNullOrEmpty(this.FormRetail.objMdlDisInfo.VipConsumerID))
                {
                    haveVipAndTmpVIP = true;
                }
                bool mDiscountExsitRelyRel = false;
                UFormBase frmSelect =null;
                // In sale state the pickup order picker is shown. In return state the e-commerce
                // order return picker is shown. Both give the chosen order as OrderSelected.
                if (ItemData.IsSaleState)
                {
                    frmSelect = new FormPickUpSelf();
                   (frmSelect as FormPickUpSelf).formRetail = this.FormRetail;
                }
                else
                {
                    frmSelect = new FormECOrderBack();
                   (frmSelect as FormECOrderBack).formRetail = this.FormRetail;
                }
                frmSelect.StartPosition = FormStartPosition.CenterParent;
                if (frmSelect.ShowDialog() == DialogResult.OK)
                {

                    DataSet ds = null;
                    DataRow row = null;
                    if (ItemData.IsSaleState)
                    {
                        ds = (frmSelect as FormPickUpSelf).OrderSelected;
                        // The order's header is the first row of its Main table. This throws if
                        // the dialog returns OK with an empty Main table, and the catch below
                        // reports the error.
                        row = (frmSelect as FormPickUpSelf).OrderSelected.Tables["Main"].Rows[0];
                    }
                    else
                    {
                        ds = (frmSelect as FormECOrderBack).OrderSelected;
                        row = (frmSelect as FormECOrderBack).OrderSelected.Tables["Main"].Rows[0];
                    }


                    //不允许修改单据
                    objFormRetail.ModelRetailVouch.CanModify = (int)AllowModifyProperty.DisAllow;
                    // The planned shipment date is the bill's repair date, formatted as a sortable
                    // date-time string.
                    objFormRetail.ItemData.PlanShipmentDate = objFormRetail.ItemData.RepairBillDate.ToString("yyyy-MM-dd HH:mm:ss");

                    objFormRetail.ModelRetailVouch.DELIVERADD = Tools.GetStringColumnValue(row["fchrDeliverAdd"]);
                    objFormRetail.ModelRetailVouch.CUSPERSON = Tools.GetStringColumnValue(row["fchrCusPerson"]);
                    objFormRetail.ModelRetailVouch.ECOrderID = Tools.GetStringColumnValue(row["fchrECOrderID"]);
                    objFormRetail.ModelRetailVouch.PostalCode = Tools.GetStringColumnValue(row["fchrPostalCode"]);
                    objFormRetail.ModelRetailVouch.MobileNo = Tools.GetStringColumnValue(row["fchrMobileNo"]);
                    objFormRetail.ModelRetailVouch.ECTradeCode = Tools.GetStringColumnValue(row["fchrECTradeCode"]);
                    objFormRetail.ModelRetailVouch.ECMemberNo = Tools.GetStringColumnValue(row["fchrMemberNo"]);
                    objFormRetail.ModelRetailVouch.ECOrderCode = Tools.GetStringColumnValue(row["fchrECOrderCode"]);
                    // fdtmECTrade is read as a string and parsed. A value that does not parse
                    // throws and ends in the catch below.
                    objFormRetail.ModelRetailVouch.ECTradeTime = Convert.ToDateTime(Tools.GetStringColumnValue(row["fdtmECTrade"]));
                    objFormRetail.ModelRetailVouch.IsECOrder = (int)EBIsECOrder.是;
                    objFormRetail.ModelRetailVouch.ShipmentDate = objFormRetail.ItemData.RepairBillDate;
                    //单据预订专柜无外部执行设定值
                    objFormRetail.ModelRetailVouch.PreSellStoreID = "FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF";
                    // The shipping store is this store, and profit is booked to the store.
                    objFormRetail.ModelRetailVouch.ShipmentStoreID = SysPara.GetString("StoreId");
                    objFormRetail.ModelRetailVouch.ProfitTo = (int)BillProfitTo.Store;

                    // The optional appointment, express and linked-order columns are copied only
                    // when the order table has them, so order sources with fewer columns still
                    // load.
                    if (row.Table.Columns.Contains("fchrAppointdate"))
                    {
                        objFormRetail.ModelRetailVouch.Appointdate = Tools.GetStringColumnValue(row["fchrAppointdate"]);
                    }
                    if (row.Table.Columns.Contains("fchrAppointtime"))
                    {
                        objFormRetail.ModelRetailVouch.Appointtime = Tools.GetStringColumnValue(row["fchrAppointtime"]);
                    }

                    if (row.Table.Columns.Contains("fintOID"))
                    {
                        objFormRetail.ModelRetailVouch.EXPRESSOID = Tools.GetIntColumnValue(row["fintOID"]);
                    }

                    if (row.Table.Columns.Contains("fchrExpresscoID"))
                    {
                        objFormRetail.ModelRetailVouch.EXPRESSID = Tools.GetStringColumnValue(row["fchrExpresscoID"]);
                    }
                    if (row.Table.Columns.Contains("fchrExpressCode"))
                    {
                        objFormRetail.ModelRetailVouch.EXPRESSCODE = Tools.GetStringColumnValue(row["fchrExpressCode"]);
                    }
                    if (row.Table.Columns.Contains("fchrExpressName"))
                    {
                        objFormRetail.ModelRetailVouch.EXPRESSNAME = Tools.GetStringColumnValue(row["fchrExpressName"]);
                    }
                    // When both express name columns exist, fchrcExpressCoName is applied last and
                    // wins over fchrExpressName.
                    if (row.Table.Columns.Contains("fchrcExpressCoName"))
                    {
                        objFormRetail.ModelRetailVouch.EXPRESSNAME = Tools.GetStringColumnValue(row["fchrcExpressCoName"]);
                    }

                    if (row.Table.Columns.Contains("fchrDRPECOrderID"))
                    {
                        objFormRetail.ModelRetailVouch.DRPECOrderID = Tools.GetStringColumnValue(row["fchrDRPECOrderID"]);
                    }
                    if (row.Table.Columns.Contains("fchrCoECOrderCode"))
                    {
                        objFormRetail.ModelRetailVouch.CoECOrderCode = Tools.GetStringColumnValue(row["fchrCoECOrderCode"]);
                    }
                    if (row.Table.Columns.Contains("fchrCoECOMobileNo"))
                    {
                        objFormRetail.ModelRetailVouch.CoECOMobileNo = Tools.GetStringColumnValue(row["fchrCoECOMobileNo"]);
                    }
                    if (row.Table.Columns.Contains("fchrCoExpressCode"))
                    {
                        objFormRetail.ModelRetailVouch.CoExpressCode = Tools.GetStringColumnValue(row["fchrCoExpressCode"]);
                    }
                    // fchrECGatheringMode, fchrPickupCode and fbitOfflinePointed are read without
                    // a column check, so every order source must supply them.
                    objFormRetail.ModelRetailVouch.ECGatheringMode = Tools.GetStringColumnValue(row["fchrECGatheringMode"]);

                    objFormRetail.ModelRetailVouch.PreSellType = (int)ECPreSellType.门店自提单;
                    // A return marks the bill as negative and sets the e-commerce state to
                    // returned.
                    if (!ItemData.IsSaleState)
                    {
                        objFormRetail.ModelRetailVouch.Negative = 1;
                        objFormRetail.ModelRetailVouch.ECState = (int)ECSaleState.退货;
                    }

                    objFormRetail.ModelRetailVouch.PickupCode = Tools.GetStringColumnValue(row["fchrPickupCode"]);
                    // A null or DBNull offline-points flag defaults to 1.
                    if (row["fbitOfflinePointed"] == null || row["fbitOfflinePointed"] == DBNull.Value)
                    {
                        objFormRetail.ModelRetailVouch.OfflinePointed = 1;
                    }
                    else
                    {
                        objFormRetail.ModelRetailVouch.OfflinePointed = Tools.GetIntColumnValue(row["fbitOfflinePointed"]);
                    }

                    // PickUpSelfDoing is set before SetBillHead, and other commands such as
                    // AddNewVIPCustomer read it to block VIP changes.
                    objFormRetail.PickUpSelfDoing = true;
                    //单据表头赋值,用于打印单据或者显示...
                    objFormRetail.SetBillHead(true);

                    //表头赋值
                    if (!haveVipAndTmpVIP)
                    {
                        // Copies the VIP from the discount model into the bill header. A VipPoint
                        // of -1 is not written to PointBalance. A new VipOperate is created for
                        // the VIP card number and initialised.
                        if (this.FormRetail.objMdlDisInfo.VipPoint != -1)
                        {
                            this.FormRetail.ModelRetailVouch.PointBalance = this.FormRetail.objMdlDisInfo.VipPoint;
                        }
                        this.FormRetail.ModelRetailVouch.vipConsumerID = this.FormRetail.objMdlDisInfo.VipConsumerID;
                        this.FormRetail.ModelRetailVouch.VIPCardClassID = this.FormRetail.objMdlDisInfo.VIPCardClassID;
                        this.FormRetail.ModelRetailVouch.VipCardCode = Tools.GetStringColumnValue(this.FormRetail.objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号"));

                        this.FormRetail.vipOperator = new VipOperate();
                        this.FormRetail.vipOperator.FormRetail = this.FormRetail;
                        this.FormRetail.vipOperator.VipID = this.FormRetail.objMdlDisInfo.VipConsumerID;
                        this.FormRetail.vipOperator.VipCode = this.FormRetail.objMdlDisInfo.GetDisNodeAttributeValue("VIP折扣", "VIP卡号").ToString();
                        this.FormRetail.vipOperator.Init();

                    }
                    // FillControl loads the order's rows into the bill from the full DataSet after
                    // the header is set. mDiscountExsitRelyRel is passed by ref.
                    objFormRetail.FillControl(ds, ref mDiscountExsitRelyRel, null, true);
                    //不允许销售、退货单“手工选择会员”和“VIP卡号输入”
                    this.FormRetail.VipSearchTxt.TextBox.TextBox.Enabled = false;
                    // Manual VIP selection and card entry are turned off for the rest of the
                    // pickup bill.
                    this.FormRetail.VipSearchTxt.SelectButton.Enabled = false;
                    this.FormRetail.VipSearchTxt.ClearButton.Enabled = false;
                    // Sets fbitReadDigitalScale to "1" on every row except the last, and only when
                    // that column exists.
                    for (int i = 0; i < objFormRetail.ItemData.Rows.Count - 1; i++)
                    {
                        if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale"))
                        {
                            objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
                        }
                    }

                }
                else
                {
                    //门店自提按钮被按下过，当前如果按取消键离开
                    //当前状态改为销售
                    objFormRetail.CurReturnType = ReturnType.Sell;
                    // The same scale-flag marking runs after a cancel, once the return type has
                    // been reset to sale.
                    for (int i = 0; i < objFormRetail.ItemData.Rows.Count - 1; i++)
                    {
                        if (objFormRetail.ItemData.Columns.Contains("fbitReadDigitalScale"))
                        {
                            objFormRetail.ItemData.Rows[i]["fbitReadDigitalScale"] = "1";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while loading the order is logged in full and shown to the cashier
                // as its message text.
                Logger.WriteLine("PickUpSelf error:" + ex.ToString());
                RetailMessageBox.ShowExclamation(ex.Message);
            }
        }
        #endregion

        #region 更换提货券
        public void ChangeNo()
        {
            // A voucher exchange, like store pickup, needs an empty bill with no presell state, a
            // sale state and no debtor customer. Each check has its own THQ message code.
            if (objFormRetail.ItemData.Count > 0)
            {
                ItemData.MessageBox("提货券", "THQ0006");
                return;
            }
            if (objFormRetail.ItemData.PresellState == 1 || objFormRetail.ItemData.PresellState == 2)
            {
                ItemData.MessageBox("提货券", "THQ0001");
                return;
            }
            if (objFormRetail.ItemData.PresellState == 3 || objFormRetail.ItemData.PresellState == 4)
            {
                ItemData.MessageBox("提货券", "THQ0002");
                return;
            }
            if (objFormRetail.ItemData.PresellState == 5 || objFormRetail.ItemData.PresellState == 6)
            {
                ItemData.MessageBox("提货券", "THQ0003");
                return;
            }
            if (!ItemData.IsSaleState)
            {
                ItemData.MessageBox("提货券", "THQ0004");
                return;
            }
            if (objFormRetail.ModelRetailVouch.oweCustomer != null && !string.IsNullOrEmpty(objFormRetail.ModelRetailVouch.oweCustomer.OCTID))
            {
                ItemData.MessageBox("提货券", "THQ0005");
                return;
            }

            try
            {
                // The pre-add check must pass before the voucher input dialog opens.
                if (!objFormRetail.CheckBeforeAddItem())
                {
                    return;
                }
                bool mDiscountExsitRelyRel = false;
                // The dialog gets the bill date and the goods data. On OK it provides the detail
                // rows, the voucher item ID, voucher number, group ID and voucher price.
                FrmChangeNoInput frmSelect = new FrmChangeNoInput(objFormRetail.ItemData.RepairBillDate, objFormRetail.ItemData);
                frmSelect.StartPosition = FormStartPosition.CenterParent;
                if (frmSelect.ShowDialog() == DialogResult.OK)
                {
                    objFormRetail.ChangeNoDoing = true;
                    objFormRetail.ModelRetailVouch.IsChangeNo = (int)EBIsChangeNO.是;
                    // The flags are set before FillControl so that the fill runs in exchange mode.
                    // The voucher price is applied only after the rows have been loaded.
                    objFormRetail.FillControl(frmSelect.dsOutputDetail, ref mDiscountExsitRelyRel, null, true);
                    objFormRetail.ModelRetailVouch.ChangeNoItemID = frmSelect.changeNoItemID;
                    objFormRetail.ModelRetailVouch.ChangeNo = frmSelect.changeNo;
                    objFormRetail.ModelRetailVouch.GroupID = frmSelect.groupID;
                    //更改提货券折扣金额后，同步所有手工折扣按提货券改价。
                    MoneyCompute(objFormRetail.ItemData, frmSelect.changeNoPrice);
                }
            }
            catch (Exception ex)
            {
                // Exchange errors are logged with the full exception and shown to the cashier.
                Logger.WriteLine("ChangeNoPickUp error:" + ex.ToString());
                RetailMessageBox.ShowExclamation(ex.Message);
            }
        }
        #endregion
    }
}
