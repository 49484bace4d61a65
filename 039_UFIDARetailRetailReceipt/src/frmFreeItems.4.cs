/*
 * Handles the continue button on the free-item form. It validates the selected receipt line and,
 * once every check passes, writes the entered values back to the parent row and the main grid's
 * DataSet. Checks run in a fixed order: free-item input, batch or production date, position,
 * process mode, required controls, and then the serial number, stored-value card and gift token
 * dialogs. Any failed check shows a message and returns early. SetRowValue and the
 * InputFreeItemsLeft event run only after all checks pass. The handler ends by repositioning the
 * touch keyboard and refreshing the stock quantity panel.
 */
using System;
using System.Data;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.Discount;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.DataAccess;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 设置选中行的赠品
    /// </summary>
    public partial class frmFreeItems : UFormBase
    {
        #region 事件

        /// <summary>
        /// 点击继续按钮，判断选择的行
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnLeft_Click(object sender, EventArgs e)
        {
            // The back-end system value is read once here and used further down. Values starting
            // with "DRP" or "NC" skip the process-mode check.
            string backsys = SysPara.GetString("BackSystem");//查看是否是DRP接口
            bool bitbatch = false;
            //是否启用批号的物品(批次管理)
            bool bitvalidday = false;
            //是否启用保质期管理

            string chrErrorInfo = "";                           //存储校验时返回的错误信息
            // A quantity below zero marks a negative line, and zero counts as non-negative. This
            // flag decides which production-date branch runs below.
            bool isNegative = false;//是否负数，负数单批次管理时检测生产日期
            //判断赠品数量小于0
            double quantity = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            if (quantity < 0)
            {
                isNegative = true;
            }

            // The batch and shelf-life flags come from the parent row, so the checks below follow
            // the selected item rather than the form's inputs.
            bitbatch = UFIDA.Retail.Common.Tools.GetBoolColumnValue(ParentRow["fbitbatch"]);
            //是否启用批号的物品(批次管理)
            bitvalidday = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);
            //是否启用保质期管理
            Control control2Focus = null;//记录哪个控件校验没有通过

            // CheckFree reports the control that failed through the ref argument. When it stays
            // null, the warning is shown with nothing to focus.
            bool blnInputFree = CheckFree(ref control2Focus);
            if (!blnInputFree)
            {
                RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0076, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                if (control2Focus != null)
                {
                    control2Focus.Focus();
                    control2Focus.Select();
                }
                return;
            }

            // With ProductManageType on, batch and production-date rules apply. Otherwise only the
            // date format is checked, and only for shelf-life items.
            if (Tools.GetBoolSysPara("ProductManageType"))
            {
                //检查批号
                if (PresellState != 1 && PresellState != 2)
                {
                    // All three blocks under this branch skip presell states 1 and 2. The batch
                    // code is checked only when automatic splitting by batch is off.
                    if (bitbatch && !SysPara.GetBoolean("AutoSpiltByBatch"))
                    {
                        // CheckBatchCode and CheckProduceDate return an empty string on success;
                        // any other text is shown as the warning.
                        chrErrorInfo = CheckBatchCode();
                        if (chrErrorInfo != "")
                        {
                            RetailMessageBox.Show(chrErrorInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return;
                        }
                    }
                }
                //检查保质期
                if (PresellState != 1 && PresellState != 2)
                {
                    // For non-negative lines, the production date is checked only for shelf-life
                    // items without batch management. For example, with batch and shelf life both
                    // on and quantity 1, only the batch code is checked.
                    if (!isNegative)
                    {
                        //当批号为false，保质期为true，要检查生产日期
                        if (bitvalidday && !bitbatch)
                        {
                            chrErrorInfo = CheckProduceDate();
                            if (chrErrorInfo != "")
                            {
                                RetailMessageBox.Show(chrErrorInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                return;
                            }
                        }
                    }
                }
                if (PresellState != 1 && PresellState != 2)
                {
                    // For negative lines, the production date is checked whenever shelf life is
                    // on, even for batch items. With batch and shelf life both on and quantity -1,
                    // both the batch code and the production date are checked.
                    if (isNegative)
                    {
                        //负数单保质期为启用，检查生产日期
                        if (bitvalidday)
                        {
                            chrErrorInfo = CheckProduceDate();
                            if (chrErrorInfo != "")
                            {
                                RetailMessageBox.Show(chrErrorInfo, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                return;
                            }
                        }
                    }
                }
            }
            else
            {
                //校验生产日期
                if (bitvalidday)
                {
                    // CheckDateFormat only checks that the date is in a valid format. A false
                    // result blocks the continue.
                    if (!CheckDateFormat())//正确日期格式检查
                    {
                        RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0078, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }
                }

            }


            // For referenced documents, the chosen position ID (uppercased) and name are copied
            // into the parent row, and no required-position check runs.
            if (IsReferData)
            {
                if (refPos != null)
                {
                    this._parentRow["fchrPosID"] = refPos.RefID.ToUpper();
                    this._parentRow["fchrPosName"] = refPos.RefName;
                }
            }
            else
            {
                // The required-position check applies to presell states 0, 3 and 4, and to state 1
                // when PreRetailPreposition is on. It also needs position management on and a line
                // that is not a unite item.
                if (itemData.PresellState == 3 || itemData.PresellState == 4 || itemData.PresellState == 0 || (PresellState == 1 && Tools.GetBoolSysPara("PreRetailPreposition")))
                {
                    //判断是否为合一化操作
                    if (Tools.GetBoolSysPara("IsPosManage") && !IsUniteItem)
                    {
                        // The check blocks only when refPos exists and its RefID is empty. When
                        // refPos is null, this check is skipped.
                        if (Tools.GetBoolSysPara("PosMustInputOnVoucherRow") && refPos != null && string.IsNullOrEmpty(refPos.RefID))
                        {
                            RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0079);
                            refPos.Select();
                            refPos.TextBox.Focus();
                            return;
                        }
                    }
                }
            }


            // The process-mode selection is required only for back ends other than DRP and NC. It
            // also needs presell state above 0, presale and in-shop processing on, fintProcess
            // equal to "1", and cmbProMode enabled and empty.
            if (!backsys.StartsWith("DRP"))
            {
                if (!backsys.StartsWith("NC"))
                {
                    //这里需要检查营销方式是否选择，
                    if (this.itemData.PresellState > 0 && Tools.GetBoolSysPara("IsPreSale"))
                    {
                        if (Tools.GetBoolSysPara("IsProcessInShop") && Tools.GetStringColumnValue(ParentRow["fintProcess"]) == "1")
                        {
                            if (cmbProMode.Enabled && string.IsNullOrEmpty(cmbProMode.ControlValue))
                            {
                                RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0331);
                                return;
                            }
                        }
                    }
                }
            }


            // Only direct children of pnContainer are scanned, and the first required control
            // found empty stops the continue. The message uses the caption text before the first
            // colon, so "Color:" becomes "Color".
            foreach (Control c in pnContainer.Controls)
            {
                //这里对那些设置为“必须输入”的列的值进行判断，必须输入的值为空时不允许继续
                if (c is UTextInfo && ((UTextInfo)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((UTextInfo)c).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((UTextInfo)c).Caption.Split(':')[0]));
                    ((UTextInfo)c).Focus();
                    return;
                }
                else if (c is ExDatePicker && ((ExDatePicker)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((ExDatePicker)c).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((ExDatePicker)c).Caption.Split(':')[0]));
                    ((ExDatePicker)c).Focus();
                    return;
                }
                else if (c is URefControl && ((URefControl)c).Mustinput.Length > 0 && string.IsNullOrEmpty(((URefControl)c).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((URefControl)c).Caption.Split(':')[0]));
                    ((URefControl)c).Focus();
                    return;
                }
            }
            // dlgSerialNo exists only when the selected line needs serial numbers. Its own input
            // check runs before anything is written.
            if (dlgSerialNo != null)//选中的行需要录入序列号
            {
                if (!dlgSerialNo.CheckInputSerialNos())
                    return;
                // For referenced documents, each serial number entered for this detail line must
                // appear in dtOldSerialNo. The lookup is skipped when no old serials were loaded.
                if (IsReferData && dtOldSerialNo != null && dtOldSerialNo.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTSerialNo") && ds.Tables["DTSerialNo"].Rows.Count > 0)
                    {
                        // AcceptChanges commits pending edits in the serial table, so deleted rows
                        // drop out and the Select below sees only current rows.
                        ds.Tables["DTSerialNo"].AcceptChanges();
                        string serialNo = "";
                        string retaialVouchDetailID = "";
                        DataRow[] dr = ds.Tables["DTSerialNo"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < dr.Length; i++)
                        {
                            serialNo = Tools.GetStringColumnValue(dr[i]["fchrSN"]);
                            retaialVouchDetailID = Tools.GetStringColumnValue(dr[i]["fchrReceiptDetailID"]);
                            // A serial is skipped when its detail ID matches an itemData row with
                            // quantity zero or more. Only negative-quantity lines, or rows with no
                            // match, are compared against the original serials.
                            DataRow[] drNewItemDatas = this.itemData.Select("fchrRetailVouchDetailID='" + retaialVouchDetailID + "'");
                            if (drNewItemDatas != null && drNewItemDatas.Length > 0)
                            {
                                double qty = Convert.ToDouble(drNewItemDatas[0]["flotQuantity"]);
                                if (qty >= 0)
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(serialNo))
                            {
                                // Single quotes are doubled so that a serial number containing a
                                // quote still forms a valid filter expression.
                                DataRow[] drOldSN = dtOldSerialNo.Select("fchrSN='" + serialNo.Replace("'", "''") + "'");
                                if (drOldSN == null || drOldSN.Length == 0)
                                {
                                    // GetDisplayRowIndex is zero-based, so 1 is added to show the
                                    // row number the user sees.
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0080, this.dlgSerialNo.GetDisplayRowIndex(dr[i]["fchrID"].ToString()) + 1, serialNo));
                                    return;
                                }
                            }
                        }
                    }
                }

                //修改主窗口SerialNo数据,释放旧Row资源
                DataTable dtSerial = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSerialNo"];
                if (dtSerial != null)
                {
                    // Serials for this detail ID are sorted as strings and joined with commas into
                    // fchrSerialNo, so "A02" and "A01" become "A01,A02". Each row's error info is
                    // cleared as it is joined.
                    DataRow[] newDRs = dtSerial.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSN");
                    string strTemp = "";
                    for (int i = 0; i < newDRs.Length; i++)
                    {
                        if (strTemp.Equals(""))
                        {
                            strTemp += newDRs[i]["fchrSN"].ToString();
                        }
                        else
                        {
                            strTemp += "," + newDRs[i]["fchrSN"].ToString();
                        }
                        newDRs[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrSerialNo"] = strTemp;
                }
            }
            // Stored-value card numbers follow the same pattern: the dialog check runs first, then
            // the comparison against the original card numbers for referenced documents.
            if (dlgSavingCardNO != null)//选中的行需要录入储值卡号
            {
                if (!dlgSavingCardNO.CheckInputSerialNos())
                    return;

                if (IsReferData && dtOldSavingCardNO != null && dtOldSavingCardNO.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTSavingCardNO") && ds.Tables["DTSavingCardNO"].Rows.Count > 0)
                    {
                        // Pending edits in the card table are committed before selecting, as with
                        // the serial table.
                        ds.Tables["DTSavingCardNO"].AcceptChanges();
                        string serialNo = "";
                        string retaialVouchDetailID = "";
                        DataRow[] dr = ds.Tables["DTSavingCardNO"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < dr.Length; i++)
                        {
                            serialNo = Tools.GetStringColumnValue(dr[i]["fchrSCNO"]);
                            retaialVouchDetailID = Tools.GetStringColumnValue(dr[i]["fchrReceiptDetailID"]);
                            DataRow[] drNewItemDatas = this.itemData.Select("fchrRetailVouchDetailID='" + retaialVouchDetailID + "'");
                            if (drNewItemDatas != null && drNewItemDatas.Length > 0)
                            {
                                double qty = Convert.ToDouble(drNewItemDatas[0]["flotQuantity"]);
                                if (qty >= 0)
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(serialNo))
                            {
                                // Quotes are doubled, and a card number missing from the original
                                // document stops the continue with its display row number.
                                DataRow[] drOldSN = dtOldSavingCardNO.Select("fchrSCNO='" + serialNo.Replace("'", "''") + "'");
                                if (drOldSN == null || drOldSN.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行储值卡号为非原单卡号！", this.dlgSavingCardNO.GetDisplayRowIndex(dr[i]["fchrID"].ToString()) + 1, serialNo));
                                    return;
                                }
                            }
                        }
                    }
                }

                //修改主窗口储值卡号数据
                DataTable dtSavingCardNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSavingCardNO"];
                if (dtSavingCardNO != null)
                {
                    // Card numbers for this detail ID are sorted and joined with commas into
                    // fchrSavingCardNO, and each row's error info is cleared.
                    DataRow[] newDRsSCN = dtSavingCardNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSCNO");
                    string strTemp = "";
                    for (int i = 0; i < newDRsSCN.Length; i++)
                    {
                        if (strTemp.Equals(""))
                        {
                            strTemp += newDRsSCN[i]["fchrSCNO"].ToString();
                        }
                        else
                        {
                            strTemp += "," + newDRsSCN[i]["fchrSCNO"].ToString();
                        }
                        newDRsSCN[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrSavingCardNO"] = strTemp;
                }
                // When the line is both serial-managed and a stored-value card, SyncSerialNoData
                // is given the card table. This runs only after the card numbers have been joined.
                if (isSN && isSavingCard)
                {
                    SyncSerialNoData(dtSavingCardNO);
                }
            }
            //如果是录入礼券时，理券号输入完成之后用礼券号信息覆盖模版中“礼券号”列信息
            if (dlgGiftToKenNO != null)//选中的行需要录入礼券号
            {
                // Gift token numbers repeat the same dialog check, original-number comparison and
                // comma joining.
                if (!dlgGiftToKenNO.CheckInputSerialNos())
                    return;

                if (IsReferData && dtOldGiftToKenNO != null && dtOldGiftToKenNO.Rows.Count > 0)
                {
                    DataSet ds = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds != null && ds.Tables.Contains("DTGiftToKenNO") && ds.Tables["DTGiftToKenNO"].Rows.Count > 0)
                    {
                        // Pending edits in the gift token table are committed so the Select below
                        // sees only current rows.
                        ds.Tables["DTGiftToKenNO"].AcceptChanges();
                        string giftTokenNo = "";
                        string retaialVouchDetailID = "";
                        DataRow[] dr = ds.Tables["DTGiftToKenNO"].Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < dr.Length; i++)
                        {
                            giftTokenNo = Tools.GetStringColumnValue(dr[i]["fchrGTNO"]);
                            retaialVouchDetailID = Tools.GetStringColumnValue(dr[i]["fchrReceiptDetailID"]);
                            DataRow[] drNewItemDatas = this.itemData.Select("fchrRetailVouchDetailID='" + retaialVouchDetailID + "'");
                            if (drNewItemDatas != null && drNewItemDatas.Length > 0)
                            {
                                double qty = Convert.ToDouble(drNewItemDatas[0]["flotQuantity"]);
                                if (qty >= 0)
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(giftTokenNo))
                            {
                                // Quotes are doubled, and a token number missing from the original
                                // document stops the continue.
                                DataRow[] drOldGTNO = dtOldGiftToKenNO.Select("fchrGTNO='" + giftTokenNo.Replace("'", "''") + "'");
                                if (drOldGTNO == null || drOldGTNO.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行礼券号为非原单券号！", this.dlgGiftToKenNO.GetDisplayRowIndex(dr[i]["fchrID"].ToString()) + 1, giftTokenNo));
                                    return;
                                }
                            }
                        }
                    }
                }

                //修改主窗口礼券号数据
                DataTable dtGiftToKenNO = (this.ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTGiftToKenNO"];
                if (dtGiftToKenNO != null)
                {
                    // Gift token numbers for this detail ID are sorted by fchrGTNO and joined with
                    // commas into fchrGiftToKenNO.
                    DataRow[] newDRsSCN = dtGiftToKenNO.Select("fchrReceiptDetailID='" + this.ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrGTNO");
                    string strTemp = "";
                    for (int i = 0; i < newDRsSCN.Length; i++)
                    {
                        if (strTemp.Equals(""))
                        {
                            strTemp += newDRsSCN[i]["fchrGTNO"].ToString();
                        }
                        else
                        {
                            strTemp += "," + newDRsSCN[i]["fchrGTNO"].ToString();
                        }
                        newDRsSCN[i]["fchrErrorInfo"] = "";
                    }
                    this.ParentRow["fchrGiftToKenNO"] = strTemp;
                }
            }

            // The row values are set only after every check has passed, and then the free-item
            // event is raised with this form.
            SetRowValue();
            formRetail.RetailBillEvents.InputFreeItemsLeft(this);//触发赠送指定商品事件

            // On touch panels, the form and keyboard are placed together. The combined footprint
            // adds 594 to the width and 184 to the height.
            if (SysPara.GetBoolean("IsTouchPanel"))//部分参数初始化时已经加上了拆分窗体宽度，这里先处理掉
            {

                int nWith = this.Width + 594;
                int nHeight = this.Height + 184;

                Rectangle rect = Screen.PrimaryScreen.WorkingArea;//得到工作区（无任务栏）大小
                int ncscWith = rect.Width;
                int ncscHight = Screen.PrimaryScreen.WorkingArea.Height;
                // If the combined height fits, the form is centered horizontally and the keyboard
                // sits just below it. With a 1024x768 work area and a 400x300 form, nHeight is
                // 484, the form goes to (312, 142) and the keyboard to y 442.
                if (nHeight <= ncscHight)
                {
                    Location = new Point((ncscWith - this.Width) / 2, (ncscHight - nHeight) / 2);
                    Point loc = Location;
                    KeyboardControl.OpenKeyboard(loc.X, (ncscHight - nHeight) / 2 + this.Height, true, InputMode.General, SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else if (nWith <= ncscWith)
                {
                    Location = new Point((ncscWith - nWith) / 2, Location.Y);
                    KeyboardControl.OpenKeyboard((ncscWith - nWith) / 2 + this.Width, Location.Y, true, InputMode.General, SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else
                {
                    // When neither dimension fits, the keyboard falls back to its fixed right-side
                    // position.
                    KeyboardControl.OpenKeyboard(KeyBoardPosition.Right, true, InputMode.General);
                }

                // The form's window handle is registered with the keyboard control.
                KeyboardControl.AddParentHandle(this.Handle);
            }

            //判断是否有库存量控件,且可见，防止录入序列号时弹出来的控件再次显示
            if (objUCGridStockQuantity != null && objUCGridStockQuantity.Visible && ParentFormRetail.showStocuQuantity)
            {
                // The stock quantity panel is refreshed only when it exists, is visible and the
                // parent form shows stock. A panel that is hidden, for example during serial
                // entry, is not brought back.
                StockQuantityClick(true);
            }
        }

        #endregion
    }
}
