/*
 * Handles cashier actions on a retail receipt: attaching "other" items to a grid line, choosing
 * the salesperson, choosing a return type, and switching between sale and return mode. Each public
 * entry point runs a chain of guards against the current row, the bill's presell state and the
 * discount model. A failed guard shows a coded message and returns before any dialog opens.
 * Helpers move the grid cursor to a neighbouring row and rebind an already open free-items dialog
 * to it. The shared state is on objFormRetail (grid, ItemData table, discount model, voucher) and
 * on ItemData flags such as IsSaleState and CurReturnType, which the mode switch flips only after
 * its checks pass.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;
using System.Xml;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class RetailBillEvents
    {
        # region 录"其它"项

        /// <summary>
        /// Returns OK only when the free-items dialog is initialised and confirmed; every guard
        /// that fails returns Cancel. The guards run only while the discount model is not saving;
        /// during saving the dialog opens at once in POS-only mode.
        /// </summary>
        public DialogResult InputFreeItems()
        {
            DialogResult DlgResult = DialogResult.Cancel;

            // Records whether the cursor sits on the last grid row, so the work can be done on the
            // row above and SelectEndRow can put the cursor back afterwards.
            bool bIsEndRow = false;

            if (objFormRetail.myGridView.CurrentCell.RowIndex >= objFormRetail.myGridView.Rows.Count - 1)
            {
                bIsEndRow = true;
            }

            if (!objFormRetail.ModelDisInfo.IsSaving)
            {
                if (IsPointPayExecuted())
                {
                    ItemData.MessageBox("积分抵款", "JFDK0009");
                    return DlgResult;
                }

                // The emptiness check below uses the row under the cursor before any move, so a
                // cursor on the last grid row is judged by that row's item.
                UFIDA.Retail.Discount.ModelItem objModelItem = objFormRetail.ItemData[objFormRetail.RowIndex];
                if (objModelItem.ItemData.Count <= 0)
                {
                    UFIDA.Retail.Discount.ItemData.MessageBox("其他项", "QTX0003");
                    return DlgResult;
                }

                // Moves the cursor up one row, keeping the column. Example: with 5 grid rows and
                // the cursor at index 4, row 3 becomes current. The model item is then re-read
                // because RowIndex now points at the new row.
                if (bIsEndRow)
                {
                    objFormRetail.myGridView.Rows[objFormRetail.myGridView.Rows.Count - 2].Selected = true;
                    objFormRetail.myGridView.CurrentCell =
                                    objFormRetail.myGridView.Rows[objFormRetail.myGridView.Rows.Count - 2].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
                    objModelItem = objFormRetail.ItemData[objFormRetail.RowIndex];
                }

                // Sale mode rejects lines with a negative quantity and return mode rejects
                // positive ones. Each failure path calls SelectEndRow first, so the cursor returns
                // to the last row before the message shows.
                if (ItemData.IsSaleState && objModelItem.Quantity < 0)
                {
                    SelectEndRow(bIsEndRow);
                    UFIDA.Retail.Discount.ItemData.MessageBox("其他项", "QTX0001");
                    return DlgResult;
                }
                else if ((!ItemData.IsSaleState) && objModelItem.Quantity > 0)
                {
                    SelectEndRow(bIsEndRow);
                    UFIDA.Retail.Discount.ItemData.MessageBox("其他项", "QTX0002");
                    return DlgResult;
                }

                //不能对促销行设置其它项
                if (!objModelItem.PromotionGroupId.Equals(string.Empty) && objModelItem.ItemData.PresellState != (int)ePreSellState.SystemLock &&
                    objModelItem.ItemData.PresellState != (int)ePreSellState.UserLock && objModelItem.ItemData.IsEndPromotionGroup(objFormRetail.RowIndex))
                {
                    SelectEndRow(bIsEndRow);
                    UFIDA.Retail.Discount.ItemData.MessageBox("其他项", "QTX0006");
                    return DlgResult;
                }

                // Presell lines in the Shipment or UnShipment state cannot take other items.
                if (objModelItem.ItemData.PresellState == (int)ePreSellState.Shipment || objModelItem.ItemData.PresellState == (int)ePreSellState.UnShipment)
                {
                    SelectEndRow(bIsEndRow);
                    UFIDA.Retail.Discount.ItemData.MessageBox("预订", "YD0016");
                    return DlgResult;
                }

                // When the promotion activity's discount state is on and the line is not locked, a
                // line with no matching GUID row in DoneSale is handled here. Unless it is both a
                // sales-promotion line and a largess line, the promotion is cancelled
                // automatically and the dialog never opens.
                bool bSaleActState = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
                DataRow[] doneRows = objFormRetail.DoneSale.Select("GUID='" + objModelItem.GUID + "'");

                if (bSaleActState && objModelItem.ItemData.PresellState != (int)ePreSellState.SystemLock &&
                    objModelItem.ItemData.PresellState != (int)ePreSellState.UserLock)
                {
                    if (doneRows == null || doneRows.Length <= 0)
                    {
                        if (!objModelItem.IsSalesPromotion || !objModelItem.IsLargess)
                        {
                            SelectEndRow(bIsEndRow);
                            AutoCancelSalePromotion();
                            return DlgResult;
                        }
                    }
                }
            }

            // The dialog gets the whole ItemData table, the bill's presell state, the current row
            // index and that row's DataRow, so it edits the same row that the grid shows.
            frmFreeItems itemDlg = new frmFreeItems();
            itemDlg.ParentFormRetail = objFormRetail;
            itemDlg.isOnlyPos = objFormRetail.ModelDisInfo.IsSaving;
            itemDlg.itemData = objFormRetail.ItemData;
            itemDlg.PresellState = objFormRetail.ItemData.PresellState;
            DataRow ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];
            itemDlg.iCurrentRowIndex = objFormRetail.RowIndex;
            itemDlg.ParentRow = ParentRow;
            // InitForm must succeed before the dialog is shown. When it returns false, nothing is
            // shown and the result stays Cancel.
            if (itemDlg.InitForm() && itemDlg.ShowDialog(objFormRetail) == DialogResult.OK)
            {
                // An index of -1 left by the dialog means there is no row to write back. Otherwise
                // the edited parent row is stored at that index.
                if (itemDlg.iCurrentRowIndex != -1)
                {
                    objFormRetail.ItemData.Update(itemDlg.ParentRow, itemDlg.iCurrentRowIndex);
                }
                DlgResult = DialogResult.OK;
            }

            // Reached on every path past the guards, so the cursor returns to the last row whether
            // or not the dialog was confirmed.
            SelectEndRow(bIsEndRow);

            objFormRetail.ShowItemInfo(false);

            return DlgResult;
        }


        /// <summary>
        /// Lets the open free-items dialog step to the previous row. It moves the grid selection up
        /// one row, rebinds the dialog to that row's DataRow and index, and reinitialises and
        /// refocuses the dialog. It does nothing on the first row.
        /// </summary>
        public void InputFreeItemsLeft(frmFreeItems itemDlg)
        {
            if (objFormRetail.myGridView.CurrentCell.RowIndex > 0)
            {
                DataRow ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.myGridView.CurrentRowIndex - 1];

                objFormRetail.myGridView.Rows[objFormRetail.myGridView.CurrentRowIndex - 1].Selected = true;
                objFormRetail.myGridView.CurrentCell =
                                objFormRetail.myGridView.Rows[objFormRetail.myGridView.CurrentRowIndex - 1].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
                // The parent row is read through RowIndex after the cursor has moved, so the
                // dialog binds to the row that is now selected.
                ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];

                itemDlg.iCurrentRowIndex = objFormRetail.RowIndex;
                itemDlg.ParentRow = ParentRow;

                itemDlg.InitForm();
                itemDlg.Activate();
                itemDlg.SetControlFocus();
            }            
        }

        /// <summary>
        /// Same as InputFreeItemsLeft but moves down one row. The bound is the item count, not the
        /// grid row count, so the cursor never steps past the last item. Example: with 3 items and
        /// the cursor at index 2, nothing happens.
        /// </summary>
        public void InputFreeItemsRight(frmFreeItems itemDlg)
        {
            if (objFormRetail.myGridView.CurrentCell.RowIndex < (objFormRetail.ItemData.Count - 1))
            {
                DataRow ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.myGridView.CurrentRowIndex + 1];

                objFormRetail.myGridView.Rows[objFormRetail.myGridView.CurrentRowIndex + 1].Selected = true;
                objFormRetail.myGridView.CurrentCell =
                                objFormRetail.myGridView.Rows[objFormRetail.myGridView.CurrentRowIndex + 1].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
                ParentRow = ((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex];

                itemDlg.iCurrentRowIndex = objFormRetail.RowIndex;
                itemDlg.ParentRow = ParentRow;

                itemDlg.InitForm();
                itemDlg.Activate();
                itemDlg.SetControlFocus();
            }
        }

        /// <summary>
        /// Does nothing when the flag is false. Otherwise it selects the last grid row and makes it
        /// current, keeping the current column, which undoes the move made in InputFreeItems.
        /// </summary>
        private void SelectEndRow(bool bIsEndRow)
        {
            if (bIsEndRow)
            {
                objFormRetail.myGridView.Rows[objFormRetail.myGridView.Rows.Count - 1].Selected = true;
                objFormRetail.myGridView.CurrentCell =
                        objFormRetail.myGridView.Rows[objFormRetail.myGridView.Rows.Count - 1].Cells[objFormRetail.myGridView.CurrentCell.ColumnIndex];
            }
        }
        #endregion

        #region 录"营业员"

        /// <summary>
        /// Lets the cashier pick a salesperson through a reference list and writes the choice to
        /// the current line, or to several lines, and to the bill header.
        /// </summary>
        public void InputEmployee()
        {
            // For presell vouchers in ShipModify or UserLock state, a change is blocked when the
            // store checked for this voucher is the local StoreId. ProfitTo 0 checks
            // ShipmentStoreID, and ProfitTo 1 checks PreSellStoreID.
            if (objFormRetail.ItemData.PresellState == (int)ePreSellState.ShipModify && objFormRetail.ModelRetailVouch.PreSellType > 0)
            {
                if ((objFormRetail.ModelRetailVouch.ProfitTo == 0 && objFormRetail.ModelRetailVouch.ShipmentStoreID == Tools.GetStringSysPara("StoreId"))
                    || (objFormRetail.ModelRetailVouch.ProfitTo == 1 && objFormRetail.ModelRetailVouch.PreSellStoreID == Tools.GetStringSysPara("StoreId")))
                {
                    ItemData.MessageBox("预订", "YD0047");
                    return;
                }
            }
            if (objFormRetail.ItemData.PresellState == (int)ePreSellState.UserLock && objFormRetail.ModelRetailVouch.PreSellType > 0)
            {
                if ((objFormRetail.ModelRetailVouch.ProfitTo == 0 && objFormRetail.ModelRetailVouch.ShipmentStoreID == Tools.GetStringSysPara("StoreId"))
                    || (objFormRetail.ModelRetailVouch.ProfitTo == 1 && objFormRetail.ModelRetailVouch.PreSellStoreID == Tools.GetStringSysPara("StoreId")))
                {
                    ItemData.MessageBox("预订", "YD0056");
                    return;
                }
            }
            // These current values go into the reference call, but the six-argument overload
            // ignores them. It returns whatever its FillControl handler last stored.
            string ID = objFormRetail.ItemData.EmployeeID;
            string Code = objFormRetail.ItemData.EmployeeCode;
            string Name = objFormRetail.ItemData.EmployeeName;

            // A system-locked presell bill refuses any salesperson change.
            if (objFormRetail.ItemData.PresellState == (int)ePreSellState.SystemLock)
            {
                ItemData.MessageBox("预订", "YD0029");
                return;
            }

            bool isEmployeeTransferred = SysPara.GetBoolean("EmployeeTransferred"); //营业员发生影响后的是否覆盖进度本行后面的行的营业员;

            // With the transfer parameter on, a presell or owing-customer bill that already has
            // lines asks for confirmation first. Any answer other than Yes aborts.
            if (isEmployeeTransferred)
            {
                if (objFormRetail.ItemData.PresellState > 0 || objFormRetail.ModelRetailVouch.HasOweCustomer)
                {
                    if (objFormRetail.ItemData.Count > 0)
                    {
                        if (ItemData.MessageBox("预订", "YD0045") != DialogResult.Yes)
                        {
                            return;
                        }
                    }
                }
            }
            // Opens the employee reference list using template "ref_EmployeeEnabled" and page
            // "50".
            InputRefInput(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0245, ref ID, ref Name, ref Code, "ref_EmployeeEnabled", "50");
            // An empty ID means nothing was chosen. In that case only the item info is refreshed
            // and no line or header changes.
            if (!ID.Equals(string.Empty))
            {
                // With transfer on for a presell or owing-customer bill, every row is updated;
                // otherwise only the current row is. In every branch, rows with a value in
                // fchrCoRetailDetailID keep their salesperson.
                if (isEmployeeTransferred)
                {
                    if (objFormRetail.ItemData.PresellState > 0 || objFormRetail.ModelRetailVouch.HasOweCustomer)
                    {
                        for (int i = 0; i < objFormRetail.ItemData.Count; i++)
                        {
                            if (string.IsNullOrEmpty(((DataTable)objFormRetail.ItemData).Rows[i]["fchrCoRetailDetailID"].ToString()))
                            {
                                objFormRetail.ItemData.UpdateEmployeeInfo(i, Name, ID, Code);
                            }
                        }
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex]["fchrCoRetailDetailID"].ToString()))
                        {
                            objFormRetail.ItemData.UpdateEmployeeInfo(objFormRetail.RowIndex, Name, ID, Code);
                        }
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(((DataTable)objFormRetail.ItemData).Rows[objFormRetail.RowIndex]["fchrCoRetailDetailID"].ToString()))
                    {
                        objFormRetail.ItemData.UpdateEmployeeInfo(objFormRetail.RowIndex, Name, ID, Code);
                    }
                }                

                // The header stores the picked employee. The "选择的营业员ID" parameter takes the
                // "营业员ID" parameter when that is non-empty, and the picked ID otherwise.
                objFormRetail.ItemData.EmployeeID = ID;
                if (string.IsNullOrEmpty(Tools.GetStringSysPara("营业员ID")))
                {
                    SysPara.AddSysPara("选择的营业员ID", ID);
                }
                else
                {
                    SysPara.AddSysPara("选择的营业员ID", Tools.GetStringSysPara("营业员ID"));
                }
                objFormRetail.ItemData.EmployeeCode = Code;
                objFormRetail.ItemData.EmployeeName = Name;
            }
            objFormRetail.ShowItemInfo(false);
        }

        /// <summary>
        /// Each call builds a new reference control whose FillControl handler copies RefID, RefNo
        /// and RefName into the m_sRef fields. After DoSelectClick returns, those fields are copied
        /// to the ref parameters, so the caller gets whatever the handler last stored.
        /// </summary>
        private void InputRefInput(string Title, ref string refID, ref string refName, ref string refNo, string templateID, string pageNumber)
        {
            refControl = new URefControl();
            refControl.FocusOnFilter = true;
            refControl_FillControlHandler += new refControl_FillControl((sender, e) =>
            {
                m_sRefID = refControl.RefID;
                m_sRefNo = refControl.RefNo;
                m_sRefName = refControl.RefName;
            });
            if (refControl_FillControlHandler != null)
                refControl.FillControl += new CustomEventHandler(refControl_FillControlHandler);
            refControl.TempalteID = templateID;
            refControl.PageNumber = pageNumber;
            refControl.Caption = Title + "：";
            refControl.DoSelectClick(null);
            refID = m_sRefID;
            refName = m_sRefName;
            refNo = m_sRefNo;
        }

        /// <summary>
        /// Modal input-box variant of the reference lookup. OK copies the chosen ID, name and code
        /// back. Any other result clears all three to empty strings, which callers treat as no
        /// selection.
        /// </summary>
        private void InputRefInput(string Title, ref string refID, ref string refName, ref string refNo, string templateID, string pageNumber, bool isEditEmp)
        {
            frmInputBox objFrmInputBox = new frmInputBox();
            objFrmInputBox.Title = Title;
            objFrmInputBox.RefID = refID;
            objFrmInputBox.RefName = refName;
            objFrmInputBox.RefNo = refNo;
            objFrmInputBox.TemplateID = templateID;
            objFrmInputBox.PageNumber = pageNumber;
            objFrmInputBox.InitReferenceForm();
            if (objFrmInputBox.ShowDialog(objFormRetail) == DialogResult.OK)
            {
                refID = objFrmInputBox.RefID;
                refName = objFrmInputBox.RefName;
                refNo = objFrmInputBox.RefNo;
            }
            else
            {
                refID = "";
                refName = "";
                refNo = "";
            }
            objFrmInputBox = null;
        }

        #endregion

        #region 整单退货

        /// <summary>
        /// Cancel returns false and leaves the current return type unchanged. Any other result
        /// stores the chosen type on both the form and ItemData, where CheckStateChange891 and
        /// later code read it.
        /// </summary>
        public bool SelectReturnType()
        {
            FormSelectReturnType returnType = new FormSelectReturnType();
            if (DialogResult.Cancel == returnType.ShowDialog(objFormRetail))
            {
                return false;
            }

            objFormRetail.CurReturnType = returnType.returnType;
            ItemData.CurReturnType = returnType.returnType;

            return true;
        }
        #endregion

        #region 切换销售形态

        /// <summary>
        /// Toggles between sale and return mode. In sale mode the toggle is refused while a pick-up
        /// or change-number flow is running.
        /// </summary>
        public void ChangeStatus()
        {
            if (ItemData.IsSaleState)
            {
                if (objFormRetail.PickUpSelfDoing)  //退货取货进行后不能退换
                {
                    ItemData.MessageBox("退换货", "THH0020");
                    return;
                }
                if (objFormRetail.ChangeNoDoing)     //退货换货进行后不能退换
                {
                    ItemData.MessageBox("退换货", "THH0021");
                    return;
                }
            }

            // Each group of presell states blocks the toggle with its own message: locked, shipped
            // or unshipped, and ship-modify or unship-modify.
            if (objFormRetail.ItemData.PresellState == (int)ePreSellState.SystemLock || objFormRetail.ItemData.PresellState == (int)ePreSellState.UserLock)
            {
                ItemData.MessageBox("预订", "YD0031");
                return;
            }
            else if (objFormRetail.ItemData.PresellState == (int)ePreSellState.Shipment || objFormRetail.ItemData.PresellState == (int)ePreSellState.UnShipment)
            {
                ItemData.MessageBox("预订", "YD0032");
                return;
            }
            else if (objFormRetail.ItemData.PresellState == (int)ePreSellState.ShipModify || objFormRetail.ItemData.PresellState == (int)ePreSellState.UnShipModify)
            {
                ItemData.MessageBox("预订", "YD0038");
                return;
            }

            // Going from sale to return is refused when a promotion group is set. When the
            // promotion activity is active, it is cancelled automatically and this call ends
            // without toggling, so the toggle must be invoked again.
            string PromotionGroupID = objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销组合", "促销组合ID").ToString();
            bool BlActState = Tools.GetBoolColumnValue(objFormRetail.ModelDisInfo.GetDisNodeAttributeValue("促销活动", "折扣状态"));
            if (ItemData.IsSaleState)
            {
                if (PromotionGroupID != string.Empty)
                {
                    ItemData.MessageBox("退换货", "THH0002");
                    return;
                }
                    //自动取消已存在促销活动
                else if (BlActState)
                {
                    AutoCancelSalePromotion();
                    return;
                }
                // After the checks pass, CheckStateChange891 decides whether the mode flips, and
                // SetBillHead(true) refreshes the bill header in both directions.
                CheckStateChange891();
                objFormRetail.SetBillHead(true);
            }
            else
            {
                CheckStateChange891();
                objFormRetail.SetBillHead(true);
            }
        }

        /// <summary>
        /// Refuses the toggle when neither returns nor changes are allowed, or when only returns
        /// are allowed and the bill already has lines. Example: fbitAllowReturn=1,
        /// fbitAllowChange=0 and 2 lines gives THH0003 and no flip; with 0 lines the mode flips.
        /// </summary>
        private void CheckStateChange()
        {
            bool bAllowReturn = Tools.GetBoolSysPara("fbitAllowReturn");
            bool bAllowChange = Tools.GetBoolSysPara("fbitAllowChange");
            bool bAllBackItem = objFormRetail.ItemData.IsAllBackItem;
            bool bExistBackItem = objFormRetail.ItemData.IsExistBackItem;
            if (!bAllowReturn && !bAllowChange)
            {
                ItemData.MessageBox("退换货", "THH0003");
                return;
            }
            if (bAllowReturn && !bAllowChange && objFormRetail.ItemData.Count > 0)
            {
                ItemData.MessageBox("退换货", "THH0003");
                return;
            }
            ItemData.IsSaleState = !ItemData.IsSaleState;
        }

        /// <summary>
        /// Does the checks for a mode switch and then flips IsSaleState. When leaving sale mode it
        /// may ask for a return type and an operator's permission. It then opens the
        /// original-receipt list for must-refer returns and starts pick-up for EC-order returns.
        /// </summary>
        private void CheckStateChange891()
        {
            // A bill on which point payment has already been executed cannot switch mode.
            if (IsPointPayExecuted())
            {
                ItemData.MessageBox("积分抵款", "JFDK0009");
                return;
            }
            if (ItemData.IsSaleState)
            {
                // A result of 0 aborts. A result of 1 flips the mode and refreshes the form at
                // once, skipping return-type selection. Any other value continues with the checks
                // below.
                int i = DeleteExistReferData();
                if (i == 0)
                {
                    return;
                }
                else if ( i == 1 )
                {
                    ItemData.IsSaleState = !ItemData.IsSaleState;
                    objFormRetail.SetState();
                    return;
                }
                // The return-type dialog appears only when ExistNormalData is false; otherwise the
                // existing CurReturnType is kept. Cancelling the dialog aborts the switch.
                if(!ExistNormalData() && !this.SelectReturnType())
                {
                    return;
                }

                bool allowReturn = Tools.GetBoolSysPara("fbitAllowReturn");
                bool returnMustRefer = Tools.GetBoolSysPara("fbitReturnMustRefer");
                // A must-refer return while returns are disallowed needs one-off authorisation.
                // After a Yes to THH0012, the operator dialog must return OK. IsSetAllowReturn
                // then stops the prompt from repeating.
                if (ItemData.CurReturnType == ReturnType.MustRefer)
                {
                    if (!allowReturn && !ItemData.IsSetAllowReturn)
                    {
                        if (DialogResult.Yes != ItemData.MessageBox("退换货", "THH0012"))
                        {
                            return;
                        }
                        frmInputOperator frmInputOperatorDlg = new frmInputOperator(UsingType.ForReturnMustRefer);
                        if (DialogResult.OK != frmInputOperatorDlg.ShowDialog(objFormRetail))
                        {
                            return;
                        }
                        ItemData.IsSetAllowReturn = true;
                        // The operator's answers overwrite fbitAllowReturn and
                        // fbitReturnMustRefer. fbitAllowNegative is written only while it is
                        // currently off, so an enabled value is never turned off here.
                        SysPara.SetSysPara("fbitAllowReturn", (frmInputOperatorDlg.AllowReturn ? 1 : 0).ToString());
                        SysPara.SetSysPara("fbitReturnMustRefer", (frmInputOperatorDlg.MustRefer ? 1 : 0).ToString());
                        if (!Tools.GetBoolSysPara("fbitAllowNegative"))
                        {
                            SysPara.SetSysPara("fbitAllowNegative", (frmInputOperatorDlg.AllowNegative ? 1 : 0).ToString());
                        }
                    }
                }
                else if (ItemData.CurReturnType == ReturnType.NoneBack)
                {
                    objFormRetail.ModelRetailVouch.CanModify = 0; //零售退货（正常销售）时，不允许修改退货单有关信息;
                    // A plain return needs the same authorisation when returns are disallowed or
                    // must refer to an original receipt. The dialog is opened in ForReturnNormal
                    // mode.
                    if (!allowReturn || returnMustRefer)
                    {
                        if (!ItemData.IsSetAllowReturn)
                        {
                            if (DialogResult.Yes != ItemData.MessageBox("退换货", "THH0012"))
                            {
                                return;
                            }
                            frmInputOperator frmInputOperatorDlg = new frmInputOperator(UsingType.ForReturnNormal);
                            if (DialogResult.OK != frmInputOperatorDlg.ShowDialog(objFormRetail))
                            {
                                return;
                            }
                            ItemData.IsSetAllowReturn = true;
                            SysPara.SetSysPara("fbitAllowReturn", (frmInputOperatorDlg.AllowReturn ? 1 : 0).ToString());
                            SysPara.SetSysPara("fbitReturnMustRefer", (frmInputOperatorDlg.MustRefer ? 1 : 0).ToString());
                            if (!Tools.GetBoolSysPara("fbitAllowNegative"))
                            {
                                SysPara.SetSysPara("fbitAllowNegative", (frmInputOperatorDlg.AllowNegative ? 1 : 0).ToString());
                            }
                        }
                    }
                }
            }
            // The mode flips only after every check above has passed. Switching back to selling
            // resets the return type to Normal.
            ItemData.IsSaleState = !ItemData.IsSaleState;
            if (ItemData.IsSaleState)
            {//restore default return type.
                ItemData.CurReturnType = ReturnType.Normal;
            }
            objFormRetail.SetState();
            // Runs after the flip: in return mode with a must-refer type, the returned-goods list
            // opens so the original receipt can be chosen.
            if (this.objFormRetail.CurReturnType == ReturnType.MustRefer && !ItemData.IsSaleState)
            {
                frmList frmListDlg = new frmList(objFormRetail, "列表_退货商品_W");
                // XmlDocument.Load throws if this file under DataPath cannot be read. That
                // exception ends the method before the list is shown.
                string strXmlFile = SysPara.GetSysPara("DataPath") + @"\xml\Receipt\单据_零售退货_原单.xml";
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.Load(strXmlFile);
                frmListDlg.StartPosition = FormStartPosition.CenterScreen;
                if (DialogResult.OK ==frmListDlg.ShowDialog(objFormRetail))
                {
                    // Once a receipt is picked, the bill is marked as a sale return.
                    objFormRetail.isSaleBack = true;
                    // If the loaded voucher has no VIP consumer, every VIP field in the discount
                    // model is cleared and the VipOperate data is reset. Otherwise a new
                    // VipOperate is bound to that consumer ID.
                    if (objFormRetail.ModelRetailVouch.vipConsumerID.Equals(""))
                    {
                        this.FormRetail.ClearVipInfo();
                        objFormRetail.objMdlDisInfo.VIPCardClassID = "";
                        objFormRetail.objMdlDisInfo.VipConsumerID = "";
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP卡号", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipConsumerID", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VipCardClassID", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "VIP等级", "0");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣等级", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "折扣状态", "False");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "Vip生日年", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "Vip生日月", "");
                        objFormRetail.objMdlDisInfo.SetDisNodeAttributeValue("VIP折扣", "Vip生日日", "");
                        VipOperate.dsVipInfo = new DataSet();
                        VipOperate.VipOnLine = false;
                    }
                    else
                    {
                        this.FormRetail.vipOperator = new VipOperate();
                        this.FormRetail.vipOperator.VipID = objFormRetail.ModelRetailVouch.vipConsumerID;
                    }

                    // Sets fbitReadDigitalScale to "1" on rows when the column exists. This loop
                    // stops before the last table row.
                    for(int i = 0;i < ((DataTable)objFormRetail.ItemData).Rows.Count - 1;i++)
                    {
                        if(((DataTable)objFormRetail.ItemData).Columns.Contains("fbitReadDigitalScale"))
                        {
                            ((DataTable)objFormRetail.ItemData).Rows[i]["fbitReadDigitalScale"] = "1";
                        }
                    }

                }
                
                
            }
            // An EC-order return requires an empty bill; otherwise THH0022 is shown and the method
            // returns. This check runs after the mode has already flipped and SetState has run.
            if (objFormRetail.CurReturnType == ReturnType.ECOrder)
            {
                if(objFormRetail.ItemData.Count > 0)
                {
                    ItemData.MessageBox("退换货", "THH0022");
                    return;
                }
                // Starts the self pick-up flow, then sets fbitReadDigitalScale to "1" on every row
                // of the table when the column exists.
                PickUpSelf();
                for(int i = 0;i < ((DataTable)objFormRetail.ItemData).Rows.Count;i++)
                {
                    if(((DataTable)objFormRetail.ItemData).Columns.Contains("fbitReadDigitalScale"))
                    {
                        ((DataTable)objFormRetail.ItemData).Rows[i]["fbitReadDigitalScale"] = "1";
                    }
                } 
               
            }
        }
        #endregion
    }
}
