/*
 * Loads one receipt detail row into a panel of input controls, checks what the user entered
 * against the system parameters, and writes the result back to that row before closing with OK.
 * SetControlValue copies row columns into the controls, and SetRowValue copies them back. Both
 * match each control's Name to a column name. btnOk_Click runs the checks in order and stops at
 * the first failure. If every check passes, it joins the serial, saving-card and gift-token
 * numbers for the row into comma lists. The Shown and FormClosed handlers hook and unhook the
 * on-screen keyboard when a touch panel is in use.
 */
#region using

using System;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.TouchKeys;
using UFIDA.Retail.Utility;

#endregion

namespace UFIDA.Retail.RetailReceipt
{
    public partial class frmFreeItems : UFormBase
    {
        #region 初始化赋值

        //循环所有自定义属性获得对应的控件，并赋值
        private void SetControlValue()
        {
            // Each control's Name is used directly as a column name of _parentRow, so every
            // control in pnContainer must have a matching column or the indexer throws.
            foreach (Control c in pnContainer.Controls)
            {
                if (c is UNumbericText)
                {
                    SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                }
                if (c is ExDatePicker)
                {
                    // A date picker is filled only when the column holds a real date. "0001-01-01"
                    // is the text SetRowValue writes for a cleared date, so it is treated as empty
                    // here and the picker stays unchecked.
                    if (_parentRow[c.Name] != null && !String.IsNullOrEmpty(Tools.GetStringColumnValue(_parentRow[c.Name])) && Tools.GetStringColumnValue(_parentRow[c.Name]) != "0001-01-01")
                    {
                        (c as ExDatePicker).Checked = "true";
                        SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                    }
                }
                if (c is UTextInfo)
                {
                    SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                }
                if (c is URefControl)
                {
                    // When the row has no promotion id, the stored value is shown and the display
                    // text comes from fbitSpecialShow. When a promotion id is present, the control
                    // is forced to "0" with display text "否", whatever the row holds.
                    if (c.Name.Equals("fbitspecial"))
                    {
                        if (Tools.GetStringColumnValue(_parentRow["fchrPromotionId"]) == "")
                        {
                            SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                            SetControlProperty(c, "RefName", _parentRow["fbitSpecialShow"]);
                        }
                        else
                        {
                            SetControlProperty(c, "ControlValue", "0");
                            SetControlProperty(c, "RefName", "否");
                        }
                    }
                    else if (c.Name == "fchrProMode")
                    {
                        // The processing mode uses the same stored text as both value and display
                        // name. An empty column clears both, so no earlier selection survives.
                        if (Tools.GetStringColumnValue(_parentRow["fchrProMode"]).Length > 0)
                        {
                            SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                            SetControlProperty(c, "RefName", _parentRow[c.Name]);
                        }
                        else
                        {
                            SetControlProperty(c, "ControlValue", "");
                            SetControlProperty(c, "RefName", "");
                        }
                    }
                    else
                    {
                        // Any other reference control gets the raw column as both its value and
                        // its display name.
                        SetControlProperty(c, "ControlValue", _parentRow[c.Name]);
                        SetControlProperty(c, "RefName", _parentRow[c.Name]);
                    }
                }
            }
            // The POS reference is handled outside the loop because its id and name come from two
            // separate columns, fchrPosID and fchrPosName.
            if (refPos != null)
            {
                //显示门店信息
                refPos.ControlValue = Tools.GetStringColumnValue(_parentRow["fchrPosName"]);
                refPos.RefID = Tools.GetStringColumnValue(_parentRow["fchrPosID"]);
                refPos.RefName = Tools.GetStringColumnValue(_parentRow["fchrPosName"]);
            }
        }



        /// <summary>
        /// 设置窗体控件的属性
        /// </summary>
        /// <param name="src">控件实例</param>
        /// <param name="PropertyName">属性名</param>
        /// <param name="PropertyValue">属性值</param>
        public void SetControlProperty(Control src, string PropertyName, object PropertyValue)
        {
            // The property is looked up by reflection. If the control has no property with that
            // name, GetPropertyInfo returns null and the call silently does nothing.
            PropertyInfo mPro = GetPropertyInfo(src, PropertyName);
            if (mPro != null)
            {
                //对可空数据类型进行判断
                if (PropertyValue == System.DBNull.Value)
                {
                    PropertyValue = null;
                }
                else if (PropertyValue.GetType().ToString() == "System.DateTime")
                    PropertyValue = ((DateTime)PropertyValue).ToString(SysPara.FormatDate());
                else if (PropertyValue.GetType().ToString() == "System.Double")
                    PropertyValue = ((double)PropertyValue).ToString((src as UNumbericText).Format);
                else if (PropertyValue.GetType().ToString() == "System.Int32")
                    PropertyValue = ((int)PropertyValue).ToString((src as UNumbericText).Format);
                mPro.SetValue(src, PropertyValue, null);
            }
        }

        #endregion init

        /// <summary>
        /// Each check below shows a message and returns, which leaves the dialog open with nothing
        /// written. Row values are changed only at the end, by SetRowValue.
        /// </summary>
        private void btnOk_Click(object sender, EventArgs e)
        {
            string strBackSystem = SysPara.GetString("BackSystem");
            bool isBatch = false;
            bool isValideDay = false;
            string strMsg = "";
            bool isIntegratePrice = false;
            // A negative quantity sets isIntegratePrice, which changes which expiry-date checks
            // run further down.
            double flotQuantity = Tools.GetDblColumnValue(ParentRow["flotQuantity"]);
            if (flotQuantity < 0)
            {//适用于【零售管理】】->【零售日报】->【卡券登记】
                isIntegratePrice = true;
            }
            isBatch = Tools.GetBoolColumnValue(ParentRow["fbitbatch"]);//批管理（表体行设置，如果是批管理的，则必须入批号） 是需要继续判断表头的批管理
            isValideDay = Tools.GetBoolColumnValue(ParentRow["fbitvalidday"]);//保质期管理（表体行设置，如果是保质期管理的，需要将商品时间（批号最前);
            Control mControl = null;
            // CheckFree sets mControl to the control it rejected, so focus can be moved there
            // after the warning.
            if (!CheckFree(ref mControl))
            {
                RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0076, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                if (mControl != null)
                {
                    mControl.Focus();
                    mControl.Select();
                }
                return;
            }
            // All three checks in this branch are skipped when PresellState is 1 or 2. Trace for a
            // row with batch and validity management and quantity -1: the first block checks the
            // batch code (if AutoSpiltByBatch is off), the second is skipped because
            // isIntegratePrice is true, and the third checks the produce date.
            if (Tools.GetBoolSysPara("ProductManageType"))//是否模拟批管理
            {
                if (PresellState != 1 && PresellState != 2)//【预售订】批管理设置的批次先不进行控制（如端点设置的批次卡号会和订数据不一致）
                {
                    if (isBatch && !SysPara.GetBoolean("AutoSpiltByBatch"))//商品定义了批次管理且非自动拆分时是否必填
                    {
                        strMsg = CheckBatchCode();
                        if (strMsg != "")
                        {
                            RetailMessageBox.Show(strMsg, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return;
                        }
                    }
                }
                if (PresellState != 1 && PresellState != 2 && !isIntegratePrice)//【预售订】批管理设置的批次先不进行控制（如端点设置的批次卡号会和订数据不一致）
                {
                    // For a non-negative row, the produce date is checked only when validity is
                    // managed without batch management.
                    if (isValideDay && !isBatch)//保质期管理
                    {
                        strMsg = CheckProduceDate();
                        if (strMsg != "")
                        {
                            RetailMessageBox.Show(strMsg, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            return;
                        }
                    }
                }
                if (PresellState != 1 && PresellState != 2)//【预售订】批管理设置的批次先不进行控制（如端点设置的批次卡号会和订数据不一致）
                {
                    // For a negative-quantity row, the produce date is checked whenever validity
                    // is managed, even if batch management is also on.
                    if (isIntegratePrice)//零售管理】】->【零售日报】->【卡券登记】卡券登记的赊销无卡券号
                    {
                        if (isValideDay)
                        {
                            strMsg = CheckProduceDate();
                            if (strMsg != "")
                            {
                                RetailMessageBox.Show(strMsg, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                return;
                            }
                        }
                    }
                }
            }
            else//批次保质期规则
            {
                // Without ProductManageType, only the date format is checked, and only for
                // validity-managed rows.
                if (isValideDay && !CheckDateFormat())
                {
                    RetailMessageBox.Show(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0078, UFIDA_Retail_RetailReceipt.RES_STR_INFO_0077, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
            }

            // For a referenced document, the POS id (upper-cased) and name are copied straight
            // into the row and the required-POS check is not applied.
            if (IsReferData)
            {
                if (refPos != null)
                {
                    _parentRow["fchrPosID"] = refPos.RefID.ToUpper();
                    _parentRow["fchrPosName"] = refPos.RefName;
                }
            }
            else
            {
                // The first three conditions test itemData.PresellState, but the last one tests
                // the form's own PresellState. The required-POS message appears only when
                // IsPosManage and PosMustInputOnVoucherRow are on, the item is not a unite item,
                // and refPos exists with an empty RefID.
                if (itemData.PresellState == 3 || itemData.PresellState == 4 || itemData.PresellState == 0
                    || (PresellState == 1 && Tools.GetBoolSysPara("PreRetailPreposition")))
                {
                    if (Tools.GetBoolSysPara("IsPosManage"))//POS账簿是否启用
                    {
                        if (!IsUniteItem)
                        {
                            if (Tools.GetBoolSysPara("PosMustInputOnVoucherRow"))//选中的情况表头、行数据必须录入POS账簿字段
                            {
                                if (refPos != null && String.IsNullOrEmpty(refPos.RefID) == true)
                                {
                                    RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0079);
                                    refPos.Select();
                                    refPos.TextBox.Focus();
                                    return;
                                }
                            }
                        }
                    }
                }
            }
            //NC、DRP不用处理（加工方式）
            if (!strBackSystem.StartsWith("DRP") && !strBackSystem.StartsWith("NC") && //DRP、NC这两种情况系统本身就要特殊处理
                this.itemData.PresellState > 0 && //预售单
                Tools.GetBoolSysPara("IsPreSale") && //[预售单生成零售单]
                Tools.GetBoolSysPara("IsProcessInShop") && //[零售单涉及加工是否在门店处理] 选中
                Tools.GetStringColumnValue(ParentRow["fintProcess"]) == "1" &&//商品涉及加工
                cmbProMode.Enabled &&//加工方式
                String.IsNullOrEmpty(cmbProMode.ControlValue))//加工方式为空
            {
                // Reached only when the back-system name starts with neither "DRP" nor "NC", the
                // item data is in a presell state above zero, IsPreSale and IsProcessInShop are
                // both on, fintProcess is "1", and cmbProMode is enabled but empty.
                RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0331);
                return;
            }


            // A control is required when its Mustinput text is non-empty. The message uses the
            // caption text before the first ':', so a caption "Batch:" is shown as "Batch". Only
            // the first empty required control in panel order is reported and focused.
            foreach (Control c in pnContainer.Controls)
            {
                if (c is UTextInfo && (c as UTextInfo).Mustinput.Length > 0 && String.IsNullOrEmpty((c as UTextInfo).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((c as UTextInfo).Caption.Split(new char[] { ':' })[0])));
                    (c as UTextInfo).TextBox.Focus();
                    return;
                }
                if (c is ExDatePicker && (c as ExDatePicker).Mustinput.Length > 0 && String.IsNullOrEmpty((c as ExDatePicker).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((c as ExDatePicker).Caption.Split(new char[] { ':' })[0])));
                    (c as ExDatePicker).Focus();
                    return;
                }
                if (c is URefControl && (c as URefControl).Mustinput.Length > 0 && String.IsNullOrEmpty((c as URefControl).ControlValue))
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0063, ((c as URefControl).Caption.Split(new char[] { ':' })[0])));
                    (c as URefControl).TextBox.Focus();
                    return;
                }
            }
            // The serial-number dialog validates its own input first. A failure returns without
            // any further message from here.
            if (dlgSerialNo != null)
            {
                if (!(dlgSerialNo as frmSerialNo).CheckInputSerialNos())
                {
                    return;
                }
                //查单数据列数据
                if (IsReferData && dtOldSerialNo!=null && dtOldSerialNo.Rows.Count>0)
                {
                    // AcceptChanges commits all pending edits in DTSerialNo before it is read.
                    // Only serials whose detail row has a negative quantity are checked. A serial
                    // with no matching itemData row is checked too, because the skip needs a match
                    // with quantity zero or above.
                    DataSet ds = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds!=null && ds.Tables.Contains("DTSerialNo") && ds.Tables["DTSerialNo"].Rows.Count > 0)
                    {
                        ds.Tables["DTSerialNo"].AcceptChanges();
                        string strSerNo = "";
                        string strReceiptDetailID = "";
                        DataRow[] drUpdate = ds.Tables["DTSerialNo"].Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < drUpdate.Length; i++)
                        {
                            strSerNo = Tools.GetStringColumnValue(drUpdate[i]["fchrSN"]);//序列号
                            strReceiptDetailID = Tools.GetStringColumnValue(drUpdate[i]["fchrReceiptDetailID"]);//来自表体fchrRetailVouchDetailID							

                            DataRow[] dr = itemData.Select("fchrRetailVouchDetailID='" + strReceiptDetailID + "'");
                            if (dr != null && dr.Length > 0)
                            {
                                double FlotQuantity = Convert.ToDouble(dr[0]["flotQuantity"]);
                                if (FlotQuantity >= 0)//只检验负数行
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(strSerNo))
                            {
                                // Single quotes are doubled so a serial containing ' still forms a
                                // valid DataTable.Select filter. The reported row number is the
                                // dialog's display index plus one, which makes it 1-based.
                                DataRow[] Srcdr = dtOldSerialNo.Select("fchrSN='" + strSerNo.Replace("'", "''") + "'");
                                if (Srcdr == null || Srcdr.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0080, dlgSerialNo.GetDisplayRowIndex(drUpdate[i]["fchrID"].ToString())+1, strSerNo));
                                    return;
                                }
                            }
                        }
                    }
                }
                // The serials for this detail row are sorted by fchrSN and joined with commas, so
                // rows "B" and "A" store "A,B". Each row's fchrErrorInfo is cleared along the way.
                DataTable dtSN = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSerialNo"];
                if (dtSN != null)
                {
                    DataRow[] drs = dtSN.Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSN");
                    string saveSN = "";
                    for (int j = 0; j < drs.Length; j++)
                    {
                        if (saveSN.Equals(""))
                        {
                            saveSN = saveSN + drs[j]["fchrSN"].ToString();
                        }
                        else
                        {
                            saveSN = saveSN + "," + drs[j]["fchrSN"].ToString();
                        }
                        drs[j]["fchrErrorInfo"] = "";
                    }
                    ParentRow["fchrSerialNo"] = saveSN;
                }
            }

            // Saving-card numbers follow the same steps as serials. They use fchrSCNO, the
            // DTSavingCardNO table, dtOldSavingCardNO and the fchrSavingCardNO column.
            if (dlgSavingCardNO != null)
            {
                if (!(dlgSavingCardNO as frmSavingCardNO).CheckInputSerialNos())
                {
                    return;
                }
                //查单数据列数据
                if (IsReferData && dtOldSavingCardNO!=null && dtOldSavingCardNO.Rows.Count > 0)
                {
                    DataSet ds = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds!=null && ds.Tables.Contains("DTSavingCardNO") && ds.Tables["DTSavingCardNO"].Rows.Count > 0)
                    {
                        ds.Tables["DTSavingCardNO"].AcceptChanges();
                        string strSerNo = "";
                        string strReceiptDetailID = "";
                        DataRow[] drUpdate = ds.Tables["DTSavingCardNO"].Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < drUpdate.Length; i++)
                        {
                            strSerNo = Tools.GetStringColumnValue(drUpdate[i]["fchrSCNO"]);//储值卡号
                            strReceiptDetailID = Tools.GetStringColumnValue(drUpdate[i]["fchrReceiptDetailID"]);//来自表体fchrRetailVouchDetailID							

                            DataRow[] dr = itemData.Select("fchrRetailVouchDetailID='" + strReceiptDetailID + "'");
                            if (dr != null && dr.Length > 0)
                            {
                                double FlotQuantity = Convert.ToDouble(dr[0]["flotQuantity"]);
                                if (FlotQuantity >= 0)//只检验负数行
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(strSerNo))
                            {
                                DataRow[] Srcdr = dtOldSavingCardNO.Select("fchrSCNO='" + strSerNo.Replace("'", "''") + "'");
                                if (Srcdr == null || Srcdr.Length == 0)
                                {
                                    // This message reports only the 1-based row index in the
                                    // format string. The card number is passed but not placed in
                                    // the text.
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行储值卡号为非原单卡号！", dlgSavingCardNO.GetDisplayRowIndex(drUpdate[i]["fchrID"].ToString()) + 1, strSerNo));
                                    return;
                                }
                            }
                        }
                    }
                }
                DataTable dtSN = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTSavingCardNO"];
                if (dtSN != null)
                {
                    DataRow[] drs = dtSN.Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrSCNO");
                    string saveSN = "";
                    for (int j = 0; j < drs.Length; j++)
                    {
                        if (saveSN.Equals(""))
                        {
                            saveSN = saveSN + drs[j]["fchrSCNO"].ToString();
                        }
                        else
                        {
                            saveSN = saveSN + "," + drs[j]["fchrSCNO"].ToString();
                        }
                        drs[j]["fchrErrorInfo"] = "";
                    }
                    ParentRow["fchrSavingCardNO"] = saveSN;
                }

                // The dtSN here is the saving-card table from this block, not the serial table. It
                // is synced only after the card numbers have been joined into the row.
                if (isSN && isSavingCard) //如果是储值卡
                {
                    SyncSerialNoData(dtSN);
                }
            }
            // Gift-token numbers follow the same steps with fchrGTNO, DTGiftToKenNO and
            // fchrGiftToKenNO. The dialog is cast to frmUnSerialGiftToKenNo for its input check.
            if (dlgGiftToKenNO != null)
            {
                if (!(dlgGiftToKenNO as frmUnSerialGiftToKenNo).CheckInputSerialNos())
                {
                    return;
                }
                //查单数据列数据
                if (IsReferData && dtOldGiftToKenNO != null && dtOldGiftToKenNO.Rows.Count > 0)
                {
                    DataSet ds = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet;
                    if (ds!=null && ds.Tables.Contains("DTGiftToKenNO") && ds.Tables["DTGiftToKenNO"].Rows.Count > 0)
                    {
                        ds.Tables["DTGiftToKenNO"].AcceptChanges();
                        string strSerNo = "";
                        string strReceiptDetailID = "";
                        DataRow[] drUpdate = ds.Tables["DTGiftToKenNO"].Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'");
                        for (int i = 0; i < drUpdate.Length; i++)
                        {
                            strSerNo = Tools.GetStringColumnValue(drUpdate[i]["fchrGTNO"]);//礼券号
                            strReceiptDetailID = Tools.GetStringColumnValue(drUpdate[i]["fchrReceiptDetailID"]);//来自表体fchrRetailVouchDetailID							

                            DataRow[] dr = itemData.Select("fchrRetailVouchDetailID='" + strReceiptDetailID + "'");
                            if (dr != null && dr.Length > 0)
                            {
                                double FlotQuantity = Convert.ToDouble(dr[0]["flotQuantity"]);
                                if (FlotQuantity >= 0)//只检验负数行
                                    continue;
                            }
                            if (!string.IsNullOrEmpty(strSerNo))
                            {
                                DataRow[] Srcdr = dtOldGiftToKenNO.Select("fchrGTNO='" + strSerNo.Replace("'", "''") + "'");
                                if (Srcdr == null || Srcdr.Length == 0)
                                {
                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行礼券号为非原单券号！", dlgGiftToKenNO.GetDisplayRowIndex(drUpdate[i]["fchrID"].ToString()) + 1, strSerNo));
                                    return;
                                }
                            }
                        }
                    }
                }
                DataTable dtGT = (ParentFormRetail.myGridView.DataSource as DataTable).DataSet.Tables["DTGiftToKenNO"];
                if (dtGT != null)
                {
                    DataRow[] drsGT = dtGT.Select("fchrReceiptDetailID='" + ParentRow["fchrRetailVouchDetailID"].ToString() + "'", "fchrGTNO");
                    string saveSN = "";
                    for (int j = 0; j < drsGT.Length; j++)
                    {
                        if (saveSN.Equals(""))
                        {
                            saveSN = saveSN + drsGT[j]["fchrGTNO"].ToString();
                        }
                        else
                        {
                            saveSN = saveSN + "," + drsGT[j]["fchrGTNO"].ToString();
                        }
                        drsGT[j]["fchrErrorInfo"] = "";
                    }
                    ParentRow["fchrGiftToKenNO"] = saveSN;
                }
            }
            // Writing back, setting DialogResult and closing happen only after every check has
            // passed. The keyboard handle is also removed in FormClosed, so with a touch panel the
            // removal runs twice.
            SetRowValue();
            DialogResult = DialogResult.OK;
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(Handle);
            }
            Close();
        }

        /// <summary>
        /// 把控件的值赋到父记录上
        /// </summary>
        private void SetRowValue()
        {
            // Only enabled controls are written, so a disabled control leaves its column exactly
            // as it was loaded.
            foreach (Control c in pnContainer.Controls)
            {
                if (c.Enabled && c is UNumbericText)
                {
                    _parentRow[c.Name] = GetControlValue(c, "ControlValue");
                }
                if (c.Enabled && c is ExDatePicker)
                {
                    if (!String.IsNullOrEmpty((c as ExDatePicker).ControlValue))
                    {
                        _parentRow[c.Name] = GetControlValue(c, "ControlValue");
                    }
                    else
                    {
                        // A cleared date is stored as DateTime.MinValue in "yyyy-MM-dd" form
                        // ("0001-01-01"). SetControlValue recognises that text as empty the next
                        // time the row is opened.
                        _parentRow[c.Name] = DateTime.MinValue.ToString("yyyy-MM-dd");
                    }

                }
                if (c.Enabled && c is UTextInfo)
                {
                    _parentRow[c.Name] = GetControlValue(c, "ControlValue");
                }
                if (c.Enabled && c is URefControl)
                {
                    if (c.Name == "fbitspecial")
                    {
                        // An empty RefID stores 0 rather than DBNull. The display name is kept in
                        // fbitSpecialShow so SetControlValue can show it again.
                        if (GetControlValue(c, "RefID").ToString().Equals(""))
                        {
                            _parentRow[c.Name] = 0;
                        }
                        else
                        {
                            _parentRow[c.Name] = GetControlValue(c, "RefID");
                        }
                        _parentRow["fbitSpecialShow"] = GetControlValue(c, "RefName");
                    }
                    else
                    {
                        // Reference controls store their display name, not their value. For
                        // fchrProMode this is overwritten below with ControlValue, because that
                        // control also matches the later check.
                        _parentRow[c.Name] = GetControlValue(c, "RefName");
                    }
                }
                if (c.Enabled && c is ExComboBox)
                {
                    _parentRow[c.Name] = GetControlValue(c, "ControlValue");
                }
                if (c.Enabled && c is URefControl && c.Name == "fchrProMode")
                {
                    // In presell states 1 or 2 with IsPreSale on, the chosen mode is stored in the
                    // system parameter ProMode and persisted through UpdateUserSetting. It is also
                    // written to the row.
                    if (formRetail.ItemData.PresellState == 1 || formRetail.ItemData.PresellState == 2)
                    {
                        if (Tools.GetBoolSysPara("IsPreSale"))
                        {
                            SysPara.SetSysPara("ProMode", GetControlValue(c, "ControlValue").ToString());
                            SysPara.UpdateUserSetting("ProMode");
                        }
                    }
                    _parentRow[c.Name] = GetControlValue(c, "ControlValue");
                }
            }
            // The POS id is upper-cased on every save, matching the referenced-document path in
            // btnOk_Click.
            if (refPos != null)
            {
                //记录门店信息
                _parentRow["fchrPosID"] = refPos.RefID.ToUpper();
                _parentRow["fchrPosName"] = refPos.RefName;
            }
        }

        /// <summary>
        /// 返回源属性值
        /// </summary>
        /// <param name="src">当前控件</param>
        /// <param name="prop">属性名称</param>
        /// <returns></returns>
        private object GetPropertyValue(Control src, PropertyInfo prop)
        {
            return prop.GetValue(src, null);
        }

        //得到所有的自定义属性
        private object GetControlValue(Control c, string strProName)
        {
            // An empty string becomes DBNull, so a cleared text box stores a database null rather
            // than "". Any other value, including 0, is returned as it is.
            PropertyInfo propertyValue = GetPropertyInfo(c, strProName);
            object objValue = GetPropertyValue(c, propertyValue);
            if (!objValue.Equals(""))
            {
                return objValue;
            }
            return DBNull.Value;
        }


        /// <summary>
        /// 取得属性值
        /// </summary>
        /// <param name="src"></param>
        /// <param name="propertyName"></param>
        /// <returns></returns>
        private PropertyInfo GetPropertyInfo(Control src, string propertyName)
        {
            // A null control yields null, and GetProperty also yields null when the type has no
            // such public property.
            if (src == null)
            {
                return null;
            }
            return src.GetType().GetProperty(propertyName);
        }

        private void frmFreeItems_Load(object sender, EventArgs e)
        {
            // The form is drawn without a border, and the Paint handler draws its one-pixel
            // outline instead.
            FormBorderStyle = FormBorderStyle.None;

            // The stock-quantity view is opened on load when the parent receipt form has it
            // switched on.
            if (ParentFormRetail.showStocuQuantity)
            {
                StockQuantityClick(false);
            }
        }

        private void frmFreeItems_Shown(object sender, EventArgs e)
        {
            // With a touch panel, the form size plus the fixed margins decides where the keyboard
            // goes. Trace with a 1080-high working area and a 400-high form: height is 584, the
            // form top is (1080-584)/2 = 248, and the keyboard opens below it at Y = 248+400 =
            // 648.
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                int width = Width + 594;
                int height = Height + 184;
                int swidth = Screen.PrimaryScreen.WorkingArea.Width;
                int sheight = Screen.PrimaryScreen.WorkingArea.Height;
                if (height <= sheight)
                {
                    Location = new Point((swidth - Width) / 2, (sheight - height) / 2);
                    Point p = Location;
                    KeyboardControl.OpenKeyboard(p.X, (sheight - height) / 2 + Height, true, InputMode.English,
                                                 SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else if (width <= swidth)
                {
                    // If the extra height does not fit but the extra width does, the form and
                    // keyboard are centred side by side. The keyboard opens just right of the form
                    // at the form's top.
                    Location = new Point((swidth - width) / 2, (sheight - Height) / 2);
                    KeyboardControl.OpenKeyboard((swidth - width) / 2 + Width, Location.Y, true, InputMode.English,
                                                 SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                else
                {
                    // If neither fits, the form is centred on its own size and the keyboard opens
                    // at the library's right-hand position.
                    Location = new Point((swidth - Width) / 2, (sheight - Height) / 2);
                    KeyboardControl.OpenKeyboard(KeyBoardPosition.Right, true, InputMode.English,
                                                 SysPara.GetBoolean("IspopVirtkeyboard"));
                }
                // Registering the form handle ties the keyboard to this form. The handle is
                // removed when the form closes or OK completes.
                KeyboardControl.AddParentHandle(Handle);
            }
            else
            {
                // Without a touch panel, the form is centred on the full screen bounds, not the
                // working area, so a taskbar is not taken into account.
                int cx = Screen.PrimaryScreen.Bounds.Width;
                int cy = Screen.PrimaryScreen.Bounds.Height;
                cx = (cx - Width) / 2;
                cy = (cy - Height) / 2;
                Location = new Point(cx, cy);
            }
            Activate();
            // Focus is set only after Activate, so that it lands in this form once it is shown.
            SetControlFocus();
        }

        /// <summary>
        /// 控件获得焦点
        /// </summary>
        public void SetControlFocus()
        {
            // Neither of the first two branches returns. Unless the isGiftToKen branch below
            // returns, the loop at the end still runs and can move focus to the first eligible
            // panel control.
            if (isSavingCard) //储值卡处理
            {
                if (dlgSavingCardNO != null && MainPanel.Controls.Contains(dlgSavingCardNO))
                {
                    dlgSavingCardNO.txtSN.TextBox.Focus();
                }
            }
            else if (isGiftToken) //电子礼券
            {
                // The serial dialog gets focus for a non-electronic gift token, or an electronic
                // one whose iPresentType is below 3.
                if (!isElecGiftToken || iPresentType < 3)
                {
                    if (dlgSerialNo != null && MainPanel.Controls.Contains(dlgSerialNo))
                    {
                        dlgSerialNo.txtSN.TextBox.Focus();
                    }
                }
            }
            // isGiftToKen is a separate flag from isGiftToken above. When its inner condition
            // holds, the method returns even if the gift-token dialog is absent, so the panel loop
            // is skipped.
            if (isGiftToKen) //礼券处理
            {
                if (!isElecGiftToken || iPresentType < 3)
                {
                    if (dlgGiftToKenNO != null && MainPanel.Controls.Contains(dlgGiftToKenNO))
                    {
                        dlgGiftToKenNO.txtSN.TextBox.Focus();
                    }
                    return;
                }
            }
            // The fallback picks the first control in collection order that can take focus and is
            // neither a Button nor a Label.
            for (int i = 0; i < pnContainer.Controls.Count; i++)
            {
                Control x = pnContainer.Controls[i];
                if (x.CanFocus && !(x is Button) && !(x is Label))
                {
                    x.Focus();
                    x.Select();
                    return;
                }
            }
        }

        #region 关闭窗口后，取消虚拟键盘快捷键绑定窗体
        /// <summary>
        /// With a touch panel, the keyboard binding is removed on every close, including Cancel,
        /// not just after OK.
        /// </summary>
        private void frmFreeItems_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (SysPara.GetBoolean("IsTouchPanel"))
            {
                KeyboardControl.RemoveParentHandle(Handle);
            }
        }
        #endregion 关闭窗口后，取消虚拟键盘快捷键绑定窗体

        #region Ui互相转化 To Text Or Resource 1.初始化Caption 2.硬编码文本信息显示成资源文本

        /// <summary>
        /// Only the window title is taken from the resources here.
        /// </summary>
        private void ApplyUIText()
        {
            Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmFreeItems_Text;
        }

        #endregion ApplyUIText

        private void frmFreeItems_Paint(object sender, PaintEventArgs e)
        {
            // One pixel is subtracted from each size because DrawRectangle covers width+1 by
            // height+1 pixels. Without it, the right and bottom edges would fall outside the
            // client area.
            e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1);
        }
    }
}
