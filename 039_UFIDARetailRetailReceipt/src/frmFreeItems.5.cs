/*
 * Handles confirming and cancelling the free-item dialog for one receipt row (ParentRow), and
 * fills its batch and produce-date controls when reference lookups complete. Confirming runs a
 * chain of checks, each of which shows a message and returns early. When all pass, it joins the
 * serial, stored-value card and gift token numbers from the DataSet behind
 * ParentFormRetail.myGridView into comma lists on ParentRow, then calls SetRowValue and
 * InputFreeItemsRight to hand control back to the retail form. Cancel puts the dtPre tables back
 * into that DataSet and rebuilds the same comma lists from them. ex_FillControl builds a lookup
 * filter from the filled fchrFree controls, and ex_BatchCodeFillControl copies position and
 * produce-date values from a chosen batch.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.TouchKeys;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFIDA.Retail.Components.UFormBase
    {
        /// <summary>
        /// Each check below shows its own message and returns, so the first failing rule ends the
        /// confirm. SetRowValue and the RetailBillEvents notification are reached only after every
        /// check and every number-list step has passed.
        /// </summary>
        private void btnRight_Click(object sender, EventArgs e)
        {
            // Read once here and used by the processing-mode check further down, which is skipped
            // when this value starts with DRP or NC.
            string backsystem = SysPara.GetString("BackSystem");

            bool hasFreeBatch = false;
            bool hasFreeValidday = false;
            string errInfo = "";

            // A negative quantity (for example -2) sets bNegative. That routes the produce-date
            // check to the negative-row branch below, and in ex_FillControl it stops batch and
            // date lookups.
            bool bNegative = false;
            double quantity = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            if (quantity < 0)
            {
                bNegative = true;
            }

            // These two row flags gate every batch and produce-date rule in this method; with both
            // false, only the generic checks remain.
            hasFreeBatch = Tools.GetBoolColumnValue(ParentRow["fbitbatch"]);
            hasFreeValidday = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);

            // CheckFree can set objCtrl through the ref argument. When it does, focus moves to
            // that control so the user lands on the field to correct; when it stays null, only the
            // message is shown.
            Control objCtrl = null;
            if (!CheckFree(ref objCtrl))
            {
                RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0076, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

                if (objCtrl != null)
                {
                    objCtrl.Focus();
                    objCtrl.Select();
                }

                return;
            }

            //货品启用批次与有效期
            if (Tools.GetBoolSysPara("ProductManageType"))
            {
                //判断批次
                if (PresellState != 1 && PresellState != 2)
                {
                    // The batch code is checked only when automatic splitting by batch is off.
                    // PresellState 1 and 2 skip all of these batch and date rules.
                    if (hasFreeBatch && !SysPara.GetBoolean("AutoSpiltByBatch"))
                    {
                        errInfo = CheckBatchCode();
                        if (errInfo != "")
                        {
                            RetailMessageBox.Show(errInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                    }
                }

                //判断有效期
               
                if (PresellState != 1 && PresellState != 2 && !bNegative)
                {
                    // For non-negative rows the produce date is checked only when batch tracking
                    // is off. With batch on, ex_BatchCodeFillControl fills the date from the
                    // chosen batch.
                    if (hasFreeValidday && !hasFreeBatch)
                    {
                        errInfo = CheckProduceDate();
                        if (errInfo != "")
                        {
                            RetailMessageBox.Show(errInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            return;
                        }
                    }
                }

                //下座生成的红冲单并且不subidt,后台的红冲XSOdt24匹配自由项未做校验
                if (PresellState != 1 && PresellState != 2)
                {
                    // For negative rows the produce date is checked whenever validity tracking is
                    // on, whether or not batches are tracked.
                    if (bNegative)
                    {
                        if (hasFreeValidday)
                        {
                            errInfo = CheckProduceDate();
                            if (errInfo != "")
                            {
                                RetailMessageBox.Show(errInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                return;
                            }
                        }
                    }
                }
              
            }
            else
            {
                // Without ProductManageType, no batch check runs; only the date format is
                // validated, and only for products that track validity.
                if (hasFreeValidday && !CheckDateFormat())
                {
                    RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0078, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
            }

            // For referenced data, the chosen position is copied onto the row with its ID
            // upper-cased. The must-enter position rule in the else branch does not apply to it.
            if (IsReferData)
            {
                if (this.refPos != null)
                {
                    this.ParentRow["fchrPosID"] = this.refPos.RefID.ToUpper();
                    this.ParentRow["fchrPosName"] = this.refPos.RefName;
                }
            }
            else
            {
                // PresellState 0, 3 and 4 always fall under the position rule; state 1 does so
                // only with PreRetailPreposition on. The block fires only with position management
                // on, a non-united item, PosMustInputOnVoucherRow on, an existing refPos and an
                // empty RefID.
                if (this.itemData.PresellState == 3 || this.itemData.PresellState == 4 || this.itemData.PresellState == 0 || (this.PresellState == 1 && Tools.GetBoolSysPara("PreRetailPreposition")))
                {
                    if (Tools.GetBoolSysPara("IsPosManage") && !IsUniteItem && Tools.GetBoolSysPara("PosMustInputOnVoucherRow") && refPos != null && string.IsNullOrEmpty(refPos.RefID))
                    {
                        RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0079);
                        this.refPos.Select();
                        this.refPos.TextBox.Focus();
                        return;
                    }
                }

            }

            //加工模式
            if (!backsystem.StartsWith("DRP") && !backsystem.StartsWith("NC"))
            {
                // The processing mode must be picked only when all of these hold: the row is
                // presale (PresellState above 0), presale and in-shop processing are both enabled,
                // the row's fintProcess is "1", and the combo is enabled. A disabled combo never
                // blocks the confirm.
                if (this.itemData.PresellState > 0 && Tools.GetBoolSysPara("IsPreSale") && Tools.GetBoolSysPara("IsProcessInShop") && Tools.GetStringColumnValue(ParentRow["fintProcess"]) == "1")
                {
                    if (cmbProMode.Enabled == true && string.IsNullOrEmpty(cmbProMode.ControlValue))
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0331);
                        return;
                    }
                }
            }


            

            //判断必输项
            foreach (Control control in this.pnContainer.Controls)
            {
                // A control is required when its Mustinput string is non-empty. The message uses
                // the caption text before the first colon, so a caption "Color:" is reported as
                // "Color". The scan follows pnContainer order and stops at the first empty
                // required control.
                if (control is UTextInfo)
                {
                    if ((control as UTextInfo).Mustinput.Length > 0 && string.IsNullOrEmpty((control as UTextInfo).ControlValue))
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (control as UTextInfo).Caption.Split(':')[0]));
                        (control as UTextInfo).Focus();
                        return;
                    }
                }
                else if (control is ExDatePicker)
                {
                    if ((control as ExDatePicker).Mustinput.Length > 0 && string.IsNullOrEmpty((control as ExDatePicker).ControlValue))
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (control as ExDatePicker).Caption.Split(':')[0]));
                        (control as ExDatePicker).Focus();
                        return;
                    }
                }
                else if (control is URefControl)
                {
                    if ((control as URefControl).Mustinput.Length > 0 && string.IsNullOrEmpty((control as URefControl).ControlValue))
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, (control as URefControl).Caption.Split(':')[0]));
                        (control as URefControl).Focus();
                        return;
                    }
                }
            }

            // The serial-number dialog validates its own input first; a false result returns
            // without a message here, leaving feedback to the dialog.
            if (dlgSerialNo != null)
            {
                if (this.dlgSerialNo.CheckInputSerialNos() == false)
                {
                    return;
                }

                // For referenced data, each serial number on this detail row must exist in
                // dtOldSerialNo. Rows found in itemData with a quantity of zero or more are
                // skipped, so effectively only negative rows, or rows missing from itemData, are
                // checked.
                if (IsReferData && dtOldSerialNo != null && dtOldSerialNo.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTSerialNo") && ds.Tables["DTSerialNo"].Rows.Count>0)
                    {
                        // AcceptChanges commits the pending edits in DTSerialNo before it is
                        // scanned.
                        ds.Tables["DTSerialNo"].AcceptChanges();
                        string sn = "";
                        string itemid = "";
                        DataRow[] rows = ds.Tables["DTSerialNo"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < rows.Length; i++)
                        {
                            sn = Tools.GetStringColumnValue(rows[i]["fchrSN"]);
                            itemid = Tools.GetStringColumnValue(rows[i]["fchrReceiptDetailID"]);

                            DataRow[] rowsItem=itemData.Select("fchrRetailVouchDetailID='"+itemid+"'");
                            if (rowsItem != null && rowsItem.Length > 0)
                            {
                                double iQty = System.Convert.ToDouble(rowsItem[0]["flotQuantity"]);
                                if (iQty >= 0) continue;
                            }

                            if (!string.IsNullOrEmpty(sn))
                            {
                                // Single quotes in the number are doubled so the value stays one
                                // literal inside the DataTable.Select filter expression.
                                DataRow[] rows2 = dtOldSerialNo.Select("fchrSN='" + sn.Replace("'", "''") + "'");
                                
                                if (rows2 == null || rows2.Length == 0)
                                {
                                    // GetDisplayRowIndex is zero-based, so 1 is added to show a
                                    // 1-based row number alongside the offending number.
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0080, (this.dlgSerialNo.GetDisplayRowIndex(rows[i]["fchrID"].ToString()) + 1), sn));
                                    return;
                                }
                            }
                        }
                    }
                }

                DataTable dtSerialNo = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSerialNo"];
                if (dtSerialNo != null)
                {
                    // The rows are sorted by fchrSN and joined with commas. For example, rows "B2"
                    // and "A1" give "A1,B2", and no rows give an empty string. Each row's
                    // fchrErrorInfo is also cleared, so stale error marks do not remain after a
                    // successful confirm.
                    DataRow[] rows = dtSerialNo.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSN");
                    string serialno = "";
                    for (int i = 0; i < rows.Length; i++)
                    {
                        if (serialno.Equals(""))
                        {
                            serialno += rows[i]["fchrSN"].ToString();
                        }
                        else
                        {
                            serialno = serialno + "," + rows[i]["fchrSN"].ToString();
                        }
                        rows[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrSerialNo"] = serialno;
                }
            }

            //储值卡
            if (dlgSavingCardNO != null)
            {
                // The stored-value card block follows the same three steps as serial numbers:
                // dialog check, original-bill check for referenced data, and rebuilding the comma
                // list. It is keyed on fchrSCNO in DTSavingCardNO.
                if (!this.dlgSavingCardNO.CheckInputSerialNos())
                {
                    return;
                }
                if (IsReferData && dtOldSavingCardNO != null && dtOldSavingCardNO.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTSavingCardNO") && ds.Tables["DTSavingCardNO"].Rows.Count > 0)
                    {
                        ds.Tables["DTSavingCardNO"].AcceptChanges();
                        string sn = "";
                        string itemid = "";
                        DataRow[] rows = ds.Tables["DTSavingCardNO"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < rows.Length; i++)
                        {
                            sn = Tools.GetStringColumnValue(rows[i]["fchrSCNO"]);
                            itemid = Tools.GetStringColumnValue(rows[i]["fchrReceiptDetailID"]);

                            DataRow[] rowsItem = itemData.Select("fchrRetailVouchDetailID='" + itemid + "'");
                            if (rowsItem != null && rowsItem.Length > 0)
                            {
                                double iQty = System.Convert.ToDouble(rowsItem[0]["flotQuantity"]);
                                // As with serial numbers, only rows that are negative in itemData,
                                // or missing from it, must match a card number from
                                // dtOldSavingCardNO.
                                if (iQty >= 0) continue;
                            }

                            if (!string.IsNullOrEmpty(sn))
                            {
                                DataRow[] rows2 = dtOldSavingCardNO.Select("fchrSCNO='" + sn.Replace("'", "''") + "'");

                                if (rows2 == null || rows2.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行储值卡号为非原单卡号！", (this.dlgSavingCardNO.GetDisplayRowIndex(rows[i]["fchrID"].ToString()) + 1), sn));
                                    return;
                                }
                            }
                        }
                    }
                }

                // This fetches the table without checking the DataSet for null; if the table is
                // absent, the list on ParentRow is left as it was.
                DataTable dtSavingCardNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSavingCardNO"];
                if (dtSavingCardNO != null)
                {
                    DataRow[] rows = dtSavingCardNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSCNO");
                    string serialno = "";
                    for (int i = 0; i < rows.Length; i++)
                    {
                        if (serialno.Equals(""))
                        {
                            serialno += rows[i]["fchrSCNO"].ToString();
                        }
                        else
                        {
                            serialno = serialno + "," + rows[i]["fchrSCNO"].ToString();
                        }
                        rows[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrSavingCardNO"] = serialno;
                }

                // SyncSerialNoData gets the card table only when the row uses both serial numbers
                // and stored-value cards, and only after fchrSavingCardNO has been written.
                if (isSN && isSavingCard)
                {
                    SyncSerialNoData(dtSavingCardNO);
                }
            }


            //礼券号
            if (dlgGiftToKenNO != null)
            {
                // The gift token block repeats the same pattern on DTGiftToKenNO, keyed on
                // fchrGTNO, and checks tokens against dtOldGiftToKenNO.
                if (!this.dlgGiftToKenNO.CheckInputSerialNos())
                {
                    return;
                }
                if (IsReferData && dtOldGiftToKenNO != null && dtOldGiftToKenNO.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTGiftToKenNO") && ds.Tables["DTGiftToKenNO"].Rows.Count > 0)
                    {
                        ds.Tables["DTGiftToKenNO"].AcceptChanges();
                        string sn = "";
                        string itemid = "";
                        DataRow[] rows = ds.Tables["DTGiftToKenNO"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < rows.Length; i++)
                        {
                            sn = Tools.GetStringColumnValue(rows[i]["fchrGTNO"]);
                            itemid = Tools.GetStringColumnValue(rows[i]["fchrReceiptDetailID"]);

                            DataRow[] rowsItem = itemData.Select("fchrRetailVouchDetailID='" + itemid + "'");
                            if (rowsItem != null && rowsItem.Length > 0)
                            {
                                double iQty = System.Convert.ToDouble(rowsItem[0]["flotQuantity"]);
                                if (iQty >= 0) continue;
                            }

                            if (!string.IsNullOrEmpty(sn))
                            {
                                DataRow[] rows2 = dtOldGiftToKenNO.Select("fchrGTNO='" + sn.Replace("'", "''") + "'");

                                if (rows2 == null || rows2.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行礼券号为非原单券号！", (this.dlgGiftToKenNO.GetDisplayRowIndex(rows[i]["fchrID"].ToString()) + 1), sn));
                                    return;
                                }
                            }
                        }
                    }
                }

                DataTable dtGiftToKenNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTGiftToKenNO"];
                if (dtGiftToKenNO != null)
                {
                    // Tokens are sorted by fchrGTNO and joined with commas into fchrGiftToKenNO,
                    // and each row's error text is cleared, matching the two blocks above.
                    DataRow[] rows = dtGiftToKenNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrGTNO");
                    string serialno = "";
                    for (int i = 0; i < rows.Length; i++)
                    {
                        if (serialno.Equals(""))
                        {
                            serialno += rows[i]["fchrGTNO"].ToString();
                        }
                        else
                        {
                            serialno = serialno + "," + rows[i]["fchrGTNO"].ToString();
                        }
                        rows[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrGiftToKenNO"] = serialno;
                }
            }



            // The row values are set before the main form is notified, so InputFreeItemsRight sees
            // the final free-item values and number lists.
            this.SetRowValue();

            //自由项输入完毕后处理主框
            formRetail.RetailBillEvents.InputFreeItemsRight(this);

            // 触摸功能处理
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                // touchx is the width needed to place the keyboard beside the form, and touchy the
                // height needed to place it below. For example, with a 400x300 form and a 1024x768
                // working area, touchy is 484, which fits. The form then moves to (312,142), and
                // the keyboard opens at x=312, y=142+300=442, directly under the form.
                int touchx = this.Width + 594;
                int touchy = this.Height + 184;

                int usableWidth = Screen.PrimaryScreen.WorkingArea.Width;
                int usableHeight = Screen.PrimaryScreen.WorkingArea.Height;

                if (touchy <= usableHeight)
                {
                    this.Location = new Point((usableWidth - this.Width) / 2, (usableHeight - touchy) / 2);

                    Point curLocation = this.Location;
                    KeyboardControl.OpenKeyboard(curLocation.X, (usableHeight - touchy) / 2 + this.Height, true, InputMode.Full, SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else if (touchx <= usableWidth)
                {
                    this.Location = new Point((usableWidth - touchx) / 2, this.Location.Y);
                    KeyboardControl.OpenKeyboard((usableWidth - touchx) / 2 + this.Width, this.Location.Y, true, InputMode.Full, SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else
                {
                    KeyboardControl.OpenKeyboard(KeyBoardPosition.Right, true, InputMode.Full, SysPara.GetBoolean("IspopVirtkeyboard"));
                }

                // Registers this form's handle with the keyboard so it is tied to this dialog.
                KeyboardControl.AddParentHandle(this.Handle);
            }

            // 自由项移动到其他行或者双击出库存表
            if (this.objUCGridStockQuantity != null && this.objUCGridStockQuantity.Visible && this.ParentFormRetail.showStocuQuantity)
            {
               StockQuantityClick(true);
            }
        }

        /// <summary>
        /// Cancel discards this dialog's number edits by swapping the saved dtPre tables back into
        /// the grid's DataSet. It then recomputes the comma lists on ParentRow from whatever tables
        /// are now present, and finally sets DialogResult to Cancel.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;

            // The live table is removed and a Copy of dtPreSerialNo is added in its place. Because
            // the added table is a copy, dtPreSerialNo itself is not placed in the DataSet.
            // Nothing is restored unless a dtPre table exists and a live table of that name is
            // present.
            if (dtPreSerialNo != null && ds != null && ds.Tables.Contains("DTSerialNo"))
            {
                ds.Tables.Remove("DTSerialNo");

                dtOldSerialNo.TableName = "DTSerialNo";

                ds.Tables.Add(dtPreSerialNo.Copy());
            }

            
            if (dtPreSavingCardNO != null && ds != null && ds.Tables.Contains("DTSavingCardNO"))
            {
                ds.Tables.Remove("DTSavingCardNO");

                dtOldSavingCardNO.TableName = "DTSavingCardNO";

                ds.Tables.Add(dtPreSavingCardNO.Copy());
            }

            if (dtPreGiftToKenNO != null && ds != null && ds.Tables.Contains("DTGiftToKenNO"))
            {
                ds.Tables.Remove("DTGiftToKenNO");
                dtOldGiftToKenNO.TableName = "DTGiftToKenNO";
                ds.Tables.Add(dtPreGiftToKenNO.Copy());
            }

            // The list is rebuilt from the table named DTSerialNo at this point, sorted by fchrSN.
            // Unlike confirm, fchrErrorInfo is not cleared here.
            if (dlgSerialNo != null)
            {
                if ((this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables.Contains("DTSerialNo"))
                {
                    DataTable dtSerialNo = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSerialNo"];
                    if (dtSerialNo != null)
                    {
                        DataRow[] rows = dtSerialNo.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSN");
                        string serialno = "";
                        for (int i = 0; i < rows.Length; i++)
                        {
                            if (serialno.Equals(""))
                            {
                                serialno += rows[i]["fchrSN"].ToString();
                            }
                            else
                            {
                                serialno = serialno + "," + rows[i]["fchrSN"].ToString();
                            }
                        }
                        this.ParentRow["fchrSerialNo"] = serialno;
                    }

                }

            }

            //储值卡
            if (dlgSavingCardNO != null)
            {
                // The card list is rebuilt the same way, sorted by fchrSCNO. It is recomputed only
                // when the card dialog exists and the DataSet holds DTSavingCardNO.
                if ((this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables.Contains("DTSavingCardNO"))
                {
                    DataTable dtSavingCardNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSavingCardNO"];
                    if (dtSavingCardNO != null)
                    {
                        DataRow[] rows = dtSavingCardNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSCNO");
                        string serialno = "";
                        for (int i = 0; i < rows.Length; i++)
                        {
                            if (serialno.Equals(""))
                            {
                                serialno += rows[i]["fchrSCNO"].ToString();
                            }
                            else
                            {
                                serialno = serialno + "," + rows[i]["fchrSCNO"].ToString();
                            }
                        }
                        this.ParentRow["fchrSavingCardNO"] = serialno;
                    }
                }

            }

            // The gift token list is rebuilt the same way, sorted by fchrGTNO, under the same two
            // conditions.
            if (dlgGiftToKenNO != null)
            {
                if ((this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables.Contains("DTGiftToKenNO"))
                {
                    DataTable dtGiftToKenNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTGiftToKenNO"];
                    if (dtGiftToKenNO != null)
                    {
                        DataRow[] rows = dtGiftToKenNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrGTNO");
                        string serialno = "";
                        for (int i = 0; i < rows.Length; i++)
                        {
                            if (serialno.Equals(""))
                            {
                                serialno += rows[i]["fchrGTNO"].ToString();
                            }
                            else
                            {
                                serialno = serialno + "," + rows[i]["fchrGTNO"].ToString();
                            }
                        }
                        this.ParentRow["fchrGiftToKenNO"] = serialno;
                    }
                }
            }

            // Setting DialogResult on a form shown with ShowDialog closes it, so this must remain
            // the last step.
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        }

        /// <summary>
        /// This does a linear search over the direct children of pnContainer only, comparing names
        /// exactly with ==. It returns the first match, or null when no control has that name.
        /// </summary>
        private Control GetValueControls(string name)
        {
            foreach (Control c in pnContainer.Controls)
            {
                if (c.Name == name) return c;
            }
            return null;
        }

        // 条码查询时带出批次码、生产日期
        private void ex_FillControl(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            // Batch and date lookups are refreshed only for rows with a non-negative quantity; a
            // negative quantity leaves every control untouched.
            bool bNegative = false;
            double quantity = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            if (quantity < 0)
            {
                bNegative = true;
            }

            string itemValue = "";
            string xml = "";
            XmlDocument xmlDoc = new XmlDocument();


            bool isFeeFreeOk = true;

            //批次过滤整单没有填的情况
            //保存批次、生产日期的selectapi参数

            bool hasFreeBatch = false;
            bool hasFreeValidday = false;
            // Both templates take the filter condition through {0} inside a double-quoted XML
            // attribute, so single quotes in the condition do not break the XML.
            string bathCodeXml = "<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCode'/><ParentCondition Value=\"{0}\"/></Data>";
            string producedtXml = "<Data><ShowIcon Value='true'/><Template Value='Ref_ProduceDate'/><ParentCondition Value=\"{0}\"/></Data>";
            string BatchUiParameter = "";

            if (Tools.GetBoolSysPara("ProductManageType") && !bNegative)
            {
                hasFreeBatch = Tools.GetBoolColumnValue(ParentRow["fbitbatch"]);
                hasFreeValidday = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);
                //  清空相应启用项目
                foreach (Control control in pnContainer.Controls)
                {
                    // With PresellState 1, batch and produce-date values are left as entered.
                    // Otherwise any value already there is cleared before a new lookup filter is
                    // installed.
                    if (PresellState != 1)  //预收订单批次码与生产日期必须手工输入
                    {
                        if (control.Name == "fchrbatchcode")
                        {
                            if (hasFreeBatch)
                            {
                                SetControlProperty(control, "RefNo", "");
                                SetControlProperty(control, "RefID", "");
                                SetControlProperty(control, "RefName", "");
                                SetControlProperty(control, "ControlValue", "");
                            }
                        }

                        if (control.Name == "fdtmproducedate")
                        {
                            if (hasFreeValidday)
                            {
                                // The produce-date control can be a reference control, which has
                                // its ref fields cleared, or another input type, which has only
                                // ControlValue cleared.
                                if (control is UFIDA.Retail.Components.URefControl)
                                {
                                    SetControlProperty(control, "RefNo", "");
                                    SetControlProperty(control, "RefID", "");
                                    SetControlProperty(control, "RefName", "");
                                    SetControlProperty(control, "ControlValue", "");
                                }
                                else
                                    SetControlProperty(control, "ControlValue", "");
                            }
                        }
                    }
                }

                // Each enabled reference control whose name contains fchrFree adds one AND
                // condition on its RefName. For example, fchrFree1 = "Red" and fchrFree2 = "L"
                // give roughly " AND fchrFree1='Red' AND fchrFree2='L' ". A single empty value
                // sets isFeeFreeOk to false, and no lookup is installed.
                foreach (Control control in pnContainer.Controls)
                {
                    if (control.Enabled && control is UFIDA.Retail.Components.URefControl)
                    {
                        itemValue = Tools.GetStringColumnValue(GetControlValue(control, "RefName"));
                        string itemname = control.Name;
                        if (itemname.IndexOf("fchrFree") >= 0)
                        {
                            if (itemValue == "")
                            {
                                isFeeFreeOk = false;
                            }
                            else
                            {
                                BatchUiParameter = string.Format(" {0} AND {1}='{2}' ", BatchUiParameter, itemname, itemValue.Replace("'", "''"));
                            }
                        }
                    }
                }

                //只有自由项值都不为空,批次和生产日期界面控件才可以加载带出数据
                //补充判断：遍历带生产日期和批次的服务器返回的xml，判断给定自由项的值是否存在
                //并且给出UI界面特定的查询条件
                if (isFeeFreeOk && !bNegative)
                {
                    // The loop breaks after the first batch or produce-date reference control it
                    // meets, so only the earlier of the two in pnContainer order gets a new
                    // filter.
                    foreach (Control control in pnContainer.Controls)
                    {
                        if (control.Name == "fchrbatchcode" && control.Enabled && control is UFIDA.Retail.Components.URefControl)
                        {
                            //过滤条码带出特殊批次
                            //处理无效批次重复显示的情况  bug50081
                            BatchUiParameter = string.Format("fchrItemID='{0}'  AND ISNULL(fchrBatchCode,'') !='' {1}", ProductID, BatchUiParameter);
                            //6-17 同时启用批次和生产日期，点击条码参照显示生产日期无任何批次
                            if (hasFreeValidday)
                            {
                                // Products that track validity use the Ref_BatchCode template;
                                // batch-only products use Ref_BatchCodeNoProduceDate.
                                xml = string.Format(bathCodeXml, BatchUiParameter);
                            }
                            else
                            {
                                xml = string.Format("<Data><ShowIcon Value='true'/><Template Value='Ref_BatchCodeNoProduceDate'/><ParentCondition Value=\"{0}\"/></Data>", BatchUiParameter);
                            }

                            xmlDoc.LoadXml(xml);
                            Type t = control.GetType();
                            // InitControl and EnableControl are reached through reflection on the
                            // control's runtime type. A control lacking either member makes
                            // InvokeMember throw.
                            t.InvokeMember("InitControl",
                            BindingFlags.InvokeMethod, null,
                            control, new object[] { xmlDoc.DocumentElement });
                            t.InvokeMember("EnableControl",
                                BindingFlags.SetProperty,
                                null, control, new object[] { "True" });
                            break;
                        }
                        else if (control.Name == "fdtmproducedate" && control.Enabled && control is UFIDA.Retail.Components.URefControl)
                        {
                            // The produce-date filter keeps the product and free-item conditions
                            // but has no batch-code condition.
                            BatchUiParameter = string.Format("fchrItemID='{0}'   {1}", ProductID, BatchUiParameter);
                            xml = string.Format(producedtXml, BatchUiParameter);
                            xmlDoc.LoadXml(xml);
                            Type t = control.GetType();
                            t.InvokeMember("InitControl",
                                BindingFlags.InvokeMethod, null,
                                control, new object[] { xmlDoc.DocumentElement });
                            t.InvokeMember("EnableControl",
                                BindingFlags.SetProperty,
                                null, control, new object[] { "True" });
                            break;
                        }
                    }
                }
            }
        }

        // 在选择批次码之后，将生产日期带出来=批次码所属的生产日期
        private void ex_BatchCodeFillControl(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
            // Copies the position from the selected batch XML into refPos. SelectSingleNode
            // returns null for a missing node, and reading InnerXml then throws; the empty catch
            // swallows that, as well as malformed XML, so the produce-date step still runs. A
            // failure partway leaves the fields set before it in place.
            try
            {
                if (this.refPos != null)
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(e.Xml);
                    XmlNode node = xmlDoc.DocumentElement.SelectSingleNode("货位ID");
                    refPos.ControlValue = node.InnerXml;
                    refPos.RefID = node.InnerXml;
                    node = xmlDoc.DocumentElement.SelectSingleNode("货位编码");
                    refPos.RefNo = node.InnerXml;
                    node = xmlDoc.DocumentElement.SelectSingleNode("货位名称");
                    refPos.RefName = node.InnerXml;
                }
            }
            catch { }

            bool hasFreeValidday = false;
            string bathCodeProduceDate = "";

            // The produce date is copied only for products that track validity; otherwise the
            // batch selection changes nothing beyond the position.
            hasFreeValidday = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);
            if (hasFreeValidday)
            {
                // The sender's RefNo is read through reflection and treated as the batch's produce
                // date.
                Type t = sender.GetType();
                bathCodeProduceDate = t.InvokeMember("RefNo",
                    BindingFlags.GetProperty, null,
                    sender, null).ToString();

                // Text that parses as a date is normalised to year-month-day with zero-padded
                // month and day. Any other text is copied unchanged, and an empty RefNo clears the
                // date control.
                if (bathCodeProduceDate != "" && Tools.IsDate(bathCodeProduceDate))
                {
                    bathCodeProduceDate = Convert.ToDateTime(bathCodeProduceDate).ToString("yyyy-MM-dd");
                }

                // There is no break, so every control in pnContainer named fdtmproducedate
                // receives the value.
                foreach (Control control in pnContainer.Controls)
                {
                    if (control.Name == "fdtmproducedate")
                    {
                        //根据条件更新为提交的批次码所对应的生产日期
                        SetControlProperty(control, "ControlValue", bathCodeProduceDate);
                    }
                }
            }
        }
    }
}
