/*
 * Handles the save and temporary-save commands of several receipt forms, choosing what to do by
 * testing the form's title text against resource strings. A temporary save calls
 * HandleEvent.SaveMain and then sets fbitTempSave=1 on the saved header row of the matching table.
 * If that update does not touch exactly one row, the header and detail rows are deleted instead. A
 * later edit save of a form whose fchrCode starts with one of the temporary prefixes saves again,
 * gets a new number from ReceiptNoRule, and rewrites fchrCode with fbitTempSave=0. Store
 * in-receipts linked to a source out-receipt are checked against that out-receipt, add their
 * quantities to it, and may close it. Other members fill batch production dates in the detail
 * grid, check grid rows and quantities, combine saving with printing, and bind grid data from a
 * data template.
 */
using System;
using System.Text;
using System.Xml;
using System.Windows.Forms;
using System.Data;
using System.Reflection;
using UFIDA.Retail.DataAccess;

using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// Declares no fields, so calls share no state in this class. Every method works from the
    /// HandleEvent in its arguments, that event's SourceForm and the controls on it, and database
    /// connections taken from SysPara. Values taken from forms or saved XML are passed through
    /// EscapeSql before being placed in SQL text.
    /// </summary>
    public class ReceiptTempSave
    {
        #region 零售单暂存

        /// <summary>
        /// Entry point for a temporary save of a new receipt. SaveMain runs first, whatever the
        /// title, and its XML output is handed to one Update helper chosen by title. Two titles map
        /// to RequireVouch, five to InOutVouch, and one each to AdjustPosition, Notices and
        /// DemandNote. The output is not checked here: an empty result makes LoadXml throw inside
        /// the helper, and the helper's empty catch ends the call with no message.
        /// </summary>
        public void TempSaveReceiptNew(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent heekEvent = args.HandleEvent;
            Control frmMain = sender as Control;
            string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
            // Substring tests are taken in order and the first group that matches wins, so a title
            // that contains strings from two groups is handled by the earlier group.
            if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0126) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0127))
            {
                UpdateRequireRecetipt(outXml, heekEvent);
                return;
            }
            else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0128) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0129) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0130) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0131) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0132))
            {
                UpdateInOutRecetipt(outXml, heekEvent);
                return;
            }
            else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0133))
            {
                UpdateAdjustPositionRecetipt(outXml, heekEvent);
                return;
            }
            else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0134))
            {
                UpdateVIPNoticeRecetipt(outXml, heekEvent);
                return;
            }
            else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0135))
            {
                UpdateDemandNoteRecetipt(outXml, heekEvent);
                return;
            }
            // Reached only when no title group matched; SaveMain has already been called by this
            // point, so the error appears after that save rather than in place of it.
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0110);
        }

        /// <summary>
        /// Temporary save of a receipt that is already open for editing. If fchrCode still has a
        /// temporary prefix, the form is saved again and the same confirmation as a first temporary
        /// save is shown with the unchanged code; the flag and the code are not touched. Otherwise
        /// a warning is shown and nothing is saved. Any exception, including a missing XML element,
        /// is caught by the outer catch and ends the call silently.
        /// </summary>
        public void TempSaveReceiptEdit(object sender, ExternalMethodCallArgs args)
        {
            try
            {
                HandleEvent heekEvent = args.HandleEvent;
                Control frmMain = sender as Control;
                // This gate is checked before SaveMain, so a receipt with a permanent number is
                // never re-saved through this path.
                if (IsTempSaveRecetipt(heekEvent))
                {
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    // A null or empty save result ends the call here with no message.
                    if (outXml != null && outXml != "")
                    {
                        string KeyStr = "";
                        // KeyStr is the name of the element in the saved XML that holds the
                        // primary key of the table that this title group writes to. The title
                        // groups are the same as in TempSaveReceiptNew, with the five InOutVouch
                        // titles tested in a different order.
                        if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0126) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0127))
                        {
                            KeyStr = "fchrRequireVouchID";
                        }
                        else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0128) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0131) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0129) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0130) || heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0132))
                        {
                            KeyStr = "fchrInOutVouchID";
                        }
                        else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0133))
                        {
                            KeyStr = "fchrAdjustPositionID";
                        }
                        else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0134))
                        {
                            KeyStr = "fchrNoticeID";
                        }
                        else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0135))
                        {
                            KeyStr = "fchrDemandNoteID";
                        }
                        else
                        {
                            // Unmatched title: the form has already been saved, but the method
                            // returns with no message.
                            return;
                        }
                        XmlDocument Doc = new XmlDocument();
                        Doc.LoadXml(outXml);
                        // SelectSingleNode returns null when the element is missing, so reading
                        // Attributes then throws. The outer catch absorbs that exception.
                        string fchrID = Doc.SelectSingleNode("Data/" + KeyStr).Attributes["Value"].Value;
                        string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

                        // The confirmation appears only when both the key and the code read from
                        // the output are non-empty.
                        if (fchrID != "" && OldCode != "")
                        {
                            RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                        }
                    }
                }
                else
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0022);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tells whether the form holds a temporarily saved receipt. It walks the form's value
        /// controls and stops at the first control named fchrCode. It reads that control's
        /// ControlValue property through reflection and returns true only when the text begins with
        /// one of the ten prefixes listed below. It returns false when there is no tracker, when no
        /// fchrCode control exists, when the control has no ControlValue property, or when any
        /// exception occurs.
        /// </summary>
        private bool IsTempSaveRecetipt(HandleEvent eventHandler)
        {
            try
            {
                Control ctl = eventHandler.SourceForm;
                ValueControls tracker = HandleEvent.GetValueControls(ctl);

                if (null == tracker)
                {
                    return false;
                }
                while (tracker.MoveNext())
                {
                    // Only the first fchrCode control is examined; every path inside this branch
                    // returns, so the loop never looks further.
                    if (tracker.CurrentControl.Name != "" && tracker.CurrentControl.Name == "fchrCode")
                    {
                        Control TempCtl = tracker.CurrentControl;
                        System.Reflection.PropertyInfo TempProperty = TempCtl.GetType().GetProperty("ControlValue");
                        if (null != TempProperty)
                        {
                            // A null ControlValue makes ToString throw, and the catch turns that
                            // into false.
                            string TempStr = TempProperty.GetValue(TempCtl, null).ToString();
                            if (TempStr.StartsWith("ZYS") || TempStr.StartsWith("ZCK") || TempStr.StartsWith("ZRK")
                                || TempStr.StartsWith("ZPI") || TempStr.StartsWith("ZOE") || TempStr.StartsWith("ZOI")
                                || TempStr.StartsWith("ZHW") || TempStr.StartsWith("ZTS") || TempStr.StartsWith("ZDX")
                                || TempStr.StartsWith("ZJK"))
                            {
                                return true;
                            }
                            return false;
                        }
                        return false;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Same walk as IsTempSaveRecetipt, but it returns true when the resource string
        /// RES_STR_INFO_0136 appears anywhere in the fchrCode text, not only at its start. A
        /// missing control, a missing property or an exception gives false.
        /// </summary>
        private bool IsNewRecetipt(HandleEvent eventHandler)
        {
            try
            {
                Control ctl = eventHandler.SourceForm;
                ValueControls tracker = HandleEvent.GetValueControls(ctl);

                if (null == tracker)
                {
                    return false;
                }
                while (tracker.MoveNext())
                {
                    if (tracker.CurrentControl.Name != "" && tracker.CurrentControl.Name == "fchrCode")
                    {
                        Control TempCtl = tracker.CurrentControl;
                        System.Reflection.PropertyInfo TempProperty = TempCtl.GetType().GetProperty("ControlValue");
                        if (null != TempProperty)
                        {
                            string TempStr = TempProperty.GetValue(TempCtl, null).ToString();
                            if (TempStr.IndexOf(UFIDA_Retail_InputData.RES_STR_INFO_0136) > -1)
                            {
                                return true;
                            }
                            return false;
                        }
                        return false;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 更新暂存表中、单据暂存标志
        /// </summary>
        /// <param name="outXml"></param>
        /// <param name="eventHandler"></param>
        private void UpdateDemandNoteRecetipt(string outXml, HandleEvent eventHandler)
        {
            // Marks a saved DemandNote as temporarily saved. The WHERE clause matches both the key
            // and the code from the save output, so the update counts one row only when the stored
            // row still carries that code.
            XmlDocument Doc = new XmlDocument();
            try
            {
                Control ctl = eventHandler.SourceForm;
                Doc.LoadXml(outXml);
                string fchrDemandNoteID = Doc.SelectSingleNode("Data/fchrDemandNoteID").Attributes["Value"].Value;
                string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                string strSQL = string.Format("update DemandNote set fbitTempSave=1 where fchrDemandNoteID='{0}' and fchrCode='{1}'", EscapeSql(fchrDemandNoteID), EscapeSql(OldCode));
                // Any other count, 0 or more than 1, takes the delete branch instead. On success,
                // the cast on the line after the message requires SourceForm to be a frmMain, and
                // it clears HasChanged on that form.
                int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (ret == 1)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                    ((frmMain)ctl).HasChanged = false;
                }
                else
                {
                    // Both statements go in one batch separated by a newline. The header delete
                    // matches ID and code, while the detail delete matches only fchrDemandNoteID,
                    // so all detail lines for that key are removed.
                    strSQL = string.Format("delete DemandNote where fchrDemandNoteID='{0}' and fchrCode='{1}'\ndelete DemandNoteDetail where fchrDemandNoteID='{0}'", EscapeSql(fchrDemandNoteID), EscapeSql(OldCode));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// 更新暂存单据，生成正式单号
        /// </summary>
        /// <param name="eventHandler"></param>
        /// <param name="outXml"></param>
        private bool ClearDemandNoteRecetiptData(HandleEvent eventHandler, string outXml)
        {
            // Turns a temporarily saved DemandNote into a permanent one. It returns false for null
            // or empty save output. Unlike the Update helpers there is no try/catch, so malformed
            // XML or a missing element throws to the caller of SaveReceiptEdit.
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";
            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrDemandNoteID = Doc.SelectSingleNode("Data/fchrDemandNoteID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

            string ruleName = "缴款单";

            // SetNewReceiptNo takes the rule name and today's date and returns the new code. Here
            // a non-empty receiptNo after the call is treated as error text and appended to the
            // error message, and the code is not used.
            string receiptCode = ReceiptNoRule.SetNewReceiptNo(ruleName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                // When the key or the old code is empty, no update runs, but the method still
                // returns true.
                if (fchrDemandNoteID != "" && OldCode != "")
                {
                    string strSQL = string.Format("update DemandNote set fchrCode='{0}',fbitTempSave=0 where fchrDemandNoteID='{1}' and fchrCode='{2}'", EscapeSql(receiptCode), EscapeSql(fchrDemandNoteID), EscapeSql(OldCode));
                    // The WHERE clause on the old code keeps the rename from touching a row whose
                    // code has already changed. A count other than 1 shows no message, yet true is
                    // still returned.
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }

        /// <summary>
        /// RequireVouch version of the temporary-save marking: the flag update needs exactly one
        /// matching row. Otherwise the header row matching ID and code is deleted, together with
        /// every RequireVouchDetail row for the ID. All exceptions are swallowed.
        /// </summary>
        private void UpdateRequireRecetipt(string outXml, HandleEvent eventHandler)
        {
            XmlDocument Doc = new XmlDocument();
            try
            {
                Control ctl = eventHandler.SourceForm;
                Doc.LoadXml(outXml);
                string fchrRequireVouchID = Doc.SelectSingleNode("Data/fchrRequireVouchID").Attributes["Value"].Value;
                string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                String strSQL = string.Format("update RequireVouch set fbitTempSave=1 where fchrRequireVouchID='{0}' and fchrCode='{1}'", EscapeSql(fchrRequireVouchID), EscapeSql(OldCode));
                int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (ret == 1)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                    ((frmMain)ctl).HasChanged = false;
                }
                else
                {
                    strSQL = string.Format("delete RequireVouch where fchrRequireVouchID='{0}' and fchrCode='{1}'\ndelete RequireVouchDetail where fchrRequireVouchID='{0}'", EscapeSql(fchrRequireVouchID), EscapeSql(OldCode));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// InOutVouch version of the same marking, shared by the five in/out titles. A count other
        /// than 1 deletes the header matching ID and code and every InOutVouchDetail row for the
        /// ID.
        /// </summary>
        private void UpdateInOutRecetipt(string outXml, HandleEvent eventHandler)
        {
            XmlDocument Doc = new XmlDocument();
            try
            {
                Control ctl = eventHandler.SourceForm;
                Doc.LoadXml(outXml);
                string fchrInOutVouchID = Doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
                string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                string strSQL = string.Format("update InOutVouch set fbitTempSave=1 where fchrInOutVouchID='{0}' and fchrCode='{1}'", EscapeSql(fchrInOutVouchID), EscapeSql(OldCode));
                int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (ret == 1)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                    ((frmMain)ctl).HasChanged = false;
                }
                else
                {
                    strSQL = string.Format("delete InOutVouch where fchrInOutVouchID='{0}' and fchrCode='{1}'\ndelete InOutVouchDetail where fchrInOutVouchID='{0}'", EscapeSql(fchrInOutVouchID), EscapeSql(OldCode));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                }
            }
            catch
            {
            }
        }

        #endregion

        #region 零售单保存

        /// <summary>
        /// Plain save of a new receipt; the XML result of SaveMain is discarded, so callers get no
        /// success flag.
        /// </summary>
        public void SaveReceiptNew(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent heekEvent = args.HandleEvent;
            Control frmMain = sender as Control;
            heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
        }

        /// <summary>
        /// Save for an existing receipt; SaveAndPrintEdit prints only when this returns true. A
        /// receipt with a temporary code goes to a branch chosen by title; each branch saves and
        /// then swaps in a permanent number. The title tests run in a different order from
        /// TempSaveReceiptNew, and the first match wins. Any other receipt is saved normally,
        /// except other-out receipts, which are handed to ExteriorFunctionForReceipt.
        /// </summary>
        public bool SaveReceiptEdit(object sender, ExternalMethodCallArgs args)
        {
            HandleEvent heekEvent = args.HandleEvent;
            Control frmMain = sender as Control;
            if (IsTempSaveRecetipt(heekEvent))
            {

                if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0126))
                {
                    //要货申请单
                    string strName = "要货申请单";
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    // The rule name for the new number comes from this branch, so the request and
                    // return titles share ClearRequireRecetiptData but draw numbers from different
                    // rules.
                    bool bRes = ClearRequireRecetiptData(outXml, strName);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0127))
                {
                    //退货申请单
                    string strName = "退货申请单";
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearRequireRecetiptData(outXml, strName);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0131))
                {
                    //店存入库单
                    ExTextBox isRequire = HandleEventHelper.FindControl("fbitConsult", args.HandleEvent.SourceForm) as ExTextBox;
                    // The receipt ID is read from the form before saving, because WriteInQuantity
                    // needs it afterwards. An empty ID stops the save and returns false with no
                    // message.
                    string fchrReceiptId = GetReceiptId(heekEvent);
                    if (fchrReceiptId == "")
                        return false;
                    // When fbitConsult is "1", both checks must pass before anything is saved.
                    // CheckInQuantity compares rows only on U8SCM; CheckOutVouch runs only on
                    // DRP860.
                    if (isRequire.ControlValue == "1")//需求确认单生成的入库单
                    {
                        if (!CheckInQuantity(sender, args))
                            return false;
                        if (SysPara.GetString("BackSystem") == "DRP860" && !CheckOutVouch(sender, args))
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0109);
                            return false;
                        }
                    }
                    // The save and the renumbering come before the quantity write-back, so the
                    // source quantities change only after a non-empty save result.
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearInOutRecetiptData(heekEvent, outXml);
                    // WriteInQuantity runs even when ClearInOutRecetiptData returned false,
                    // because only the save output is tested. It adds to the source rows each time
                    // it runs, so one save must lead to one call.
                    if (isRequire.ControlValue == "1" && !string.IsNullOrEmpty(outXml))
                    {
                        WriteInQuantity(fchrReceiptId);
                    }
                    // CloseReceipt runs after the quantities have been written back, and it
                    // returns by itself when the output is empty or fbitConsult is not "1".
                    CloseReceipt(args, outXml);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0128))
                {
                    //店存出库单

                    ExTextBox isRequire = HandleEventHelper.FindControl("fbitConsult", args.HandleEvent.SourceForm) as ExTextBox;
                    string fchrReceiptId = GetReceiptId(heekEvent);

                    // Store out-receipt: there is no quantity check here; only a DRP860 receipt
                    // with fbitConsult "1" must pass CheckOutVouch.
                    if (isRequire != null && isRequire.ControlValue == "1" && SysPara.GetString("BackSystem") == "DRP860" && !CheckOutVouch(sender, args))
                    {
                        RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0108);
                        return false;
                    }
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearInOutRecetiptData(heekEvent, outXml);
                    if (isRequire.ControlValue == "1" && !string.IsNullOrEmpty(outXml))
                    {
                        WriteInQuantity(fchrReceiptId);
                    }
                    // AcceptChanges on the detail table, applied to the grid's DataSet, commits
                    // all row states: Added and Modified rows become Unchanged, and Deleted rows
                    // are removed. It runs whatever the save returned.
                    ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
                    DataTable dtmp = (grdGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                    dtmp.AcceptChanges();
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0129))
                {
                    //其他出库
                    string _newReceiptNo = "";
                    // Other out-receipt: the temporary save is delegated. Its out value is passed
                    // to ClearRequireRecetiptDataQT as that method's outXml and loaded with
                    // LoadXml, so it must be XML holding Data/fchrInOutVouchID and Data/fchrCode.
                    bool _success = false;
                    ExteriorFunctionForReceipt exteriorReceipt = new ExteriorFunctionForReceipt();
                    _success = exteriorReceipt.TempSaveReceipt(sender, args, out _newReceiptNo);

                    if (_success)
                    {
                        // Renumbering runs only when the delegated save reported success.
                        _success = ClearRequireRecetiptDataQT(heekEvent, _newReceiptNo);
                    }
                    return _success;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0130))
                {
                    //其他入库
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    // Other in-receipt: ClearRequireRecetiptDataQT picks its rule name from the
                    // title, just as it does for the other-out path.
                    bool bRes = ClearRequireRecetiptDataQT(heekEvent, outXml);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0132))
                {
                    //店内加工入库单
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    // Store processing in-receipt: ClearInOutRecetiptData picks the processing
                    // rule name by testing the title for RES_STR_INFO_0132.
                    bool bRes = ClearInOutRecetiptData(heekEvent, outXml);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0133))
                {
                    //货位调整单
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearPositionRecetiptData(heekEvent, outXml);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0134))
                {
                    //VIP短信通知单
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearVIPNoticeRecetiptData(heekEvent, outXml);
                    return bRes;
                }
                else if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0135))
                {
                    //缴款单
                    string outXml = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
                    bool bRes = ClearDemandNoteRecetiptData(heekEvent, outXml);
                    return bRes;
                }
                // A temporary code with no matching title shows an error and saves nothing.
                RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0107);
                return false;
            }

            // Path for receipts whose code has no temporary prefix.
            XmlElement Node = (XmlElement)args.ConfigNode;
            String outXmlNew = "";

            // Other out-receipts with a permanent code are saved entirely by
            // ExteriorFunctionForReceipt, and the CustomMessage attribute is left unchanged.
            if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0129))
            {
                //其他出库
                ExteriorFunctionForReceipt exteriorReceipt = new ExteriorFunctionForReceipt();
                return exteriorReceipt.SaveReceipt(sender, args);
            }

            // The attribute is changed on the config node itself, so the value "false" stays on
            // that XmlElement for any later call that receives the same node.
            if (Node.HasAttribute("CustomMessage"))
            {
                Node.Attributes["CustomMessage"].Value = "false";
            }
            outXmlNew = heekEvent.SaveMain((XmlElement)args.ConfigNode, frmMain);
            // Only the empty string counts as failure; any other result, null included, returns
            // true.
            if (outXmlNew == "")
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Rebuilds the detail table so that every line looks new. It copies the table first so
        /// that the values survive, and calls Delete on each original row. It then adds one new row
        /// per copied row, with fchrInOutVouchDetailID set to DBNull. The columns are copied by
        /// index, which works because Copy keeps the same column order.
        /// </summary>
        private void ChangeGridData(object sender, ExternalMethodCallArgs args)
        {
            ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
            DataTable dgTable = (grdGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
            DataTable tmpTable = dgTable.Copy();
            int max = dgTable.Rows.Count;
            for (int j = 0; j < max; j++)
            {
                dgTable.Rows[j].Delete();
            }
            foreach (DataRow _dr in tmpTable.Rows)
            {
                _dr["fchrInOutVouchDetailID"] = DBNull.Value;
                DataRow _drOne = dgTable.NewRow();
                for (int i = 0; i < tmpTable.Columns.Count; i++)
                {
                    _drOne[i] = _dr[i];
                }
                dgTable.Rows.Add(_drOne);
            }
        }

        /// <summary>
        /// 自动关单
        /// </summary>
        /// <param name="outXml"></param>
        private void CloseReceipt(ExternalMethodCallArgs args, string outXml)
        {
            // The early returns make this a no-op when the save produced no output or when the
            // receipt was not created from a source out-receipt.
            if (outXml == null || outXml == "")
            {
                return;
            }
            ExTextBox isRequire = HandleEventHelper.FindControl("fbitConsult", args.HandleEvent.SourceForm) as ExTextBox;
            if (isRequire.ControlValue != "1")
                return;
            // This label holds the ID of the source out-receipt, which is the row that may be
            // closed.
            ExLabel fchrOutVouchID = HandleEventHelper.FindControl("fchrOutVouchID", args.HandleEvent.SourceForm) as ExLabel;
            string strBackSystem = SysPara.GetString("BackSystem");
            string strViewTable = "";
            // The back system decides which view lists the source out-receipt's lines that still
            // lack an in-receipt.
            if (strBackSystem == "U8SCM")
            {
                //自动关闭对应的出库单，发出关闭需求确认单的信息
                strViewTable = "viewOutVouchForOut";
            }
            else if (strBackSystem == "NC5X")
            {
                //自动关闭对应的出库单，发出关闭需求确认单的信息
                strViewTable = "viewOutVouchForOutNC";
            }

            //当出库单对应的入库单已全部完成，则关闭出库单，并关闭需求确认单
            StringBuilder strBuild = new StringBuilder();
            // One T-SQL batch counts the view rows for the source out-receipt. Only when the count
            // is 0 does it set fintState to 1, and only if the current state is null or 0, so a
            // receipt already in another state is left alone. For example, a count of 2 changes
            // nothing, while a count of 0 with state null sets state 1.
            strBuild.Append("Declare @fintRecordNumber as int\n");
            strBuild.AppendFormat("SELECT @fintRecordNumber=COUNT(*) FROM {0} WHERE fchrInOutVouchID='{1}'\n", strViewTable, EscapeSql(fchrOutVouchID.ControlValue));
            strBuild.Append("IF @fintRecordNumber=0\n");
            strBuild.AppendFormat("UPDATE InOutVouch SET fintState =1 where fchrInOutVouchID='{0}' AND  ISNULL(fintState,0)= 0", EscapeSql(fchrOutVouchID.ControlValue));

            SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strBuild.ToString());
        }

        /// <summary>
        /// Renumbers a temporarily saved other in- or out-receipt in InOutVouch. The rule name is
        /// chosen by two independent title tests, so a title matching both takes the in-receipt
        /// rule. A title matching neither passes an empty rule name to SetNewReceiptNo. Empty
        /// output returns false, and a non-empty receiptNo shows the error and returns false.
        /// </summary>
        private bool ClearRequireRecetiptDataQT(HandleEvent eventHandler, string outXml)
        {
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";
            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrID = Doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
            string strName = "";
            if (eventHandler.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0129))
            {
                strName = "其他出库单";
            }
            if (eventHandler.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0130))
            {
                strName = "其他入库单";
            }
            string receiptCode = ReceiptNoRule.SetNewReceiptNo(strName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                if (fchrID != "" && OldCode != "")
                {
                    // The update sets the new code and clears the flag only on the row that still
                    // has the old temporary code; a count other than 1 shows no message but still
                    // returns true.
                    String strSQL = "update InOutVouch set fchrCode='" + EscapeSql(receiptCode) + "',fbitTempSave=0 where fchrInOutVouchID='" + EscapeSql(fchrID) + "' and fchrCode='" + EscapeSql(OldCode) + "'";
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }

        /// <summary>
        /// Renumbers a RequireVouch receipt using the rule name passed in by SaveReceiptEdit. The
        /// flow is the same as the other Clear methods: empty output gives false, a number error
        /// gives false, and otherwise true, whether or not the update touched one row.
        /// </summary>
        private bool ClearRequireRecetiptData(string outXml, string strRuleName)
        {
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";

            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrRequireVouchID = Doc.SelectSingleNode("Data/fchrRequireVouchID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

            string strName = strRuleName;

            string receiptCode = ReceiptNoRule.SetNewReceiptNo(strName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                if (fchrRequireVouchID != "" && OldCode != "")
                {
                    String strSQL = "update RequireVouch set fchrCode='" + EscapeSql(receiptCode) + "',fbitTempSave=0 where fchrRequireVouchID='" + EscapeSql(fchrRequireVouchID) + "' and fchrCode='" + EscapeSql(OldCode) + "'";
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }

        /// <summary>
        /// Renumbers a store out-, processing in- or store in-receipt in InOutVouch. Any title that
        /// matches neither RES_STR_INFO_0128 nor RES_STR_INFO_0132 falls to the store in-receipt
        /// rule name, which is how the RES_STR_INFO_0131 branch is served. Failure cases mirror the
        /// other Clear methods.
        /// </summary>
        private bool ClearInOutRecetiptData(HandleEvent eventHandler, string outXml)
        {
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";

            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrID = Doc.SelectSingleNode("Data/fchrInOutVouchID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
            string strName = "";
            if (eventHandler.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0128))
            {
                strName = "店存出库单";
            }
            else if (eventHandler.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0132))
            {
                strName = "店内加工入库单";
            }
            else
            {
                strName = "店存入库单";
            }
            string receiptCode = ReceiptNoRule.SetNewReceiptNo(strName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                if (fchrID != "" && OldCode != "")
                {
                    String strSQL = "update InOutVouch set fchrCode='" + EscapeSql(receiptCode) + "',fbitTempSave=0 where fchrInOutVouchID='" + EscapeSql(fchrID) + "' and fchrCode='" + EscapeSql(OldCode) + "'";
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }

        /// <summary>
        /// 获取当前单据id
        /// </summary>
        /// <param name="eventHandler"></param>
        /// <returns></returns>
        private string GetReceiptId(HandleEvent eventHandler)
        {
            // Same control walk as IsTempSaveRecetipt, but it looks for fchrInOutVouchID and
            // returns its ControlValue text. It returns an empty string when there is no tracker,
            // no such control, no property, or any exception.
            try
            {
                Control ctl = eventHandler.SourceForm;
                ValueControls tracker = HandleEvent.GetValueControls(ctl);

                if (null == tracker)
                {
                    return "";
                }
                while (tracker.MoveNext())
                {
                    if (tracker.CurrentControl.Name != "" && tracker.CurrentControl.Name == "fchrInOutVouchID")
                    {
                        Control TempCtl = tracker.CurrentControl;
                        System.Reflection.PropertyInfo TempProperty = TempCtl.GetType().GetProperty("ControlValue");
                        if (null != TempProperty)
                        {
                            string TempStr = TempProperty.GetValue(TempCtl, null).ToString();
                            return TempStr;
                        }
                        return "";
                    }
                }
                return "";
            }
            catch
            {
                return "";
            }
        }

        public void SetRecetiptState(object sender, ExternalMethodCallArgs args)
        {
            // The cast on the next line requires SourceForm to be a frmMain; clearing HasChanged
            // makes the form report no unsaved changes. An InvalidCastException is not caught
            // here.
            HandleEvent heekEvent = args.HandleEvent;
            Control frmMain = heekEvent.SourceForm;
            ((frmMain)frmMain).HasChanged = false;
        }

        /// <summary>
        /// 验证数据表格中数据
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckDataGrid(object sender, ExternalMethodCallArgs args)
        {
            // Returns false with warning RES_STR_INFO_0054 when the grid's DataSet has no DTDetail
            // table, has no rows, or has exactly one row that HasEmptyRow reports as empty. Any
            // exception, such as a missing grid or a DataSource that is not a DataSet, returns
            // true, so the check then lets the action go ahead.
            try
            {
                HandleEvent eventHandler = args.HandleEvent;
                ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", eventHandler.SourceForm) as ExUltraGrid;
                DataSet myDataSets = (DataSet)grdGrid.DataSource;
                DataTable dtDataGrid = myDataSets.Tables["DTDetail"];
                if (null == dtDataGrid)
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                    return false;
                }
                // For example, 0 rows fails and a single empty row fails. Two rows pass without
                // HasEmptyRow being called. Rows.Count also counts rows in the Deleted state.
                if (dtDataGrid.Rows.Count < 1 || (dtDataGrid.Rows.Count == 1 && HandleEvent.HasEmptyRow(eventHandler.InitFormClass.DGrid, dtDataGrid)))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0054);
                    return false;
                }
                return true;
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// 计算序列号生产日期是否为空，为空根据批号进行计算
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void FullBatchProduceDate(object sender, ExternalMethodCallArgs args)
        {
            // Fills production and invalid dates in the detail grid. The config node names the
            // batch column and the production date column; if either attribute is missing, the
            // access throws, and nothing here catches it. First, where both date columns exist, an
            // empty fdtmInvalidDate is copied from fdtmProduceDate. The method then stops for back
            // system DRP860, for ProductManageType true, or when there is no fchrItemID column.
            // Otherwise each live row is looked up in the database and filled.
            string strBatchCodeField = args.ConfigNode.Attributes["BatchCodeField"].Value;
            string strProduceDateField = args.ConfigNode.Attributes["ProduceDateField"].Value;
            HandleEvent heekEvent = args.HandleEvent;
            ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", heekEvent.SourceForm) as ExUltraGrid;
            DataSet myDataSets = (DataSet)grdGrid.DataSource;
            DataTable dtDataGrid = myDataSets.Tables["DTDetail"];
            //有效期对应的字段赋值
            bool _colProduceDateExist = false;
            if ((dtDataGrid.Columns.Contains("fdtmInvalidDate")) && (dtDataGrid.Columns.Contains("fdtmProduceDate")))
            {
                _colProduceDateExist = true;
                for (int i = 0; i < dtDataGrid.Rows.Count; i++)
                {
                    // Deleted and Detached rows are skipped because reading values from a deleted
                    // row throws DeletedRowInaccessibleException.
                    if (dtDataGrid.Rows[i].RowState != DataRowState.Deleted && dtDataGrid.Rows[i].RowState != DataRowState.Detached)
                    {
                        // A DBNull cell gives an empty string from ToString, so null and empty
                        // cells are both filled.
                        if ("".Equals(dtDataGrid.Rows[i]["fdtmInvalidDate"].ToString()))
                        {
                            dtDataGrid.Rows[i]["fdtmInvalidDate"] = dtDataGrid.Rows[i]["fdtmProduceDate"];
                        }
                    }
                }
            }

            if (SysPara.GetString("BackSystem").Equals("DRP860"))
            {
                return;
            }
            if (SysPara.GetBoolean("ProductManageType"))
            {
                return;
            }
            if (!dtDataGrid.Columns.Contains("fchrItemID"))
            {
                return;
            }
            string itemId = "";
            string _BatchCode = "";
            string _ProduceDate = "";
            DataSet dsTmp = new DataSet();
            DataTable dt = new DataTable();
            // Each live row costs one database round trip through GetBatchCodeProduceDate.
            for (int i = 0; i < dtDataGrid.Rows.Count; i++)
            {
                if (dtDataGrid.Rows[i].RowState != DataRowState.Deleted && dtDataGrid.Rows[i].RowState != DataRowState.Detached)
                {
                    itemId = Tools.GetStringColumnValue(dtDataGrid.Rows[i]["fchrItemID"]);
                    _BatchCode = Tools.GetStringColumnValue(dtDataGrid.Rows[i][strBatchCodeField]);
                    _ProduceDate = Tools.GetStringColumnValue(dtDataGrid.Rows[i][strProduceDateField]);
                    dsTmp = GetBatchCodeProduceDate(itemId, _BatchCode, _ProduceDate);
                    // The lookup returns 3 tables when a production date was given, 2 when it was
                    // empty, and none when the query failed. Rows with fewer than 2 tables are
                    // left unchanged, and Tables[2] is read only on the branch where the date was
                    // given.
                    if (dsTmp.Tables.Count >= 2)
                    {
                        dt = dsTmp.Tables[0];
                        // Only items whose first Item row has fbitValidDay true are filled; other
                        // items keep what was typed.
                        if (dt.Rows.Count >= 1 && Tools.GetBoolColumnValue(dt.Rows[0]["fbitValidDay"]))//有保质期
                        {
                            // With an empty batch code, the fixed date literal is written to the
                            // production date column, and also to fdtmInvalidDate when both date
                            // columns exist.
                            if (_BatchCode.Equals(""))//批号为空的情况，生产日期填充2222-02-03
                            {
                                dtDataGrid.Rows[i][strProduceDateField] = "2222-02-03";
                                if (_colProduceDateExist)
                                {
                                    dtDataGrid.Rows[i]["fdtmInvalidDate"] = "2222-02-03";
                                }
                            }
                            else
                            {
                                if (_ProduceDate.Equals(""))//生产日期为空的情况，库存中有该商品该批号的情况，根据库存中的生产日期进行填充，没有则填充2222-02-03
                                {
                                    // Tables[1] holds stock rows for the item and batch in the
                                    // order set by the query; its first row supplies the date, or
                                    // the fixed literal is used when it is empty.
                                    dt = dsTmp.Tables[1];
                                    if (dt.Rows.Count < 1)
                                    {
                                        dtDataGrid.Rows[i][strProduceDateField] = "2222-02-03";
                                        if (_colProduceDateExist)
                                        {
                                            dtDataGrid.Rows[i]["fdtmInvalidDate"] = "2222-02-03";
                                        }
                                    }
                                    else
                                    {
                                        dtDataGrid.Rows[i][strProduceDateField] = dt.Rows[0]["fdtmProduceDate"];
                                        if (_colProduceDateExist)
                                        {
                                            dtDataGrid.Rows[i]["fdtmInvalidDate"] = dt.Rows[0]["fdtmProduceDate"];
                                        }
                                    }
                                }
                                else//批号不为空，生产日期不为空
                                {
                                    // Tables[2] holds stock rows that also match the typed date.
                                    // If one exists, the row is left as typed. If none exists, the
                                    // first Tables[1] date replaces the typed one, or the fixed
                                    // literal when Tables[1] is empty too.
                                    dt = dsTmp.Tables[2];
                                    if (dt.Rows.Count < 1)//库存没有批号对应的生产日期情况
                                    {
                                        dt = dsTmp.Tables[1];
                                        if (dt.Rows.Count < 1)
                                        {
                                            dtDataGrid.Rows[i][strProduceDateField] = "2222-02-03";
                                            if (_colProduceDateExist)
                                            {
                                                dtDataGrid.Rows[i]["fdtmInvalidDate"] = "2222-02-03";
                                            }
                                        }
                                        else
                                        {
                                            dtDataGrid.Rows[i][strProduceDateField] = dt.Rows[0]["fdtmProduceDate"];
                                            if (_colProduceDateExist)
                                            {
                                                dtDataGrid.Rows[i]["fdtmInvalidDate"] = dt.Rows[0]["fdtmProduceDate"];
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds one batch of two or three SELECT statements and runs it as a single call. Table 0
        /// is the item's fbitBatch and fbitValidDay. Table 1 is the item's stock rows for the
        /// batch. Table 2, added only when a production date is given, also filters on that date.
        /// Any exception returns an empty DataSet, which FullBatchProduceDate treats as no data.
        /// </summary>
        private DataSet GetBatchCodeProduceDate(string fchrItemID, string fchrBatchCode, string fdtmProduceDate)
        {
            DataSet dsOut = new DataSet();
            try
            {
                StringBuilder strBuild = new StringBuilder();
                strBuild.AppendFormat("select fbitBatch ,fbitValidDay from Item Where fchrItemID='{0}';", EscapeSql(fchrItemID));

                // The Setting subqueries decide which stock rows count. IsCheckItemStocks = 0
                // keeps only rows with flotQuantity > 0, and 1 keeps all rows. A null fchrValue
                // reads as 1 in the first test and 0 in the second, so neither matches and no rows
                // return. Both filters also require ftinItemModel='1' and fbitNoUsed='0'.
                strBuild.Append("SELECT fdtmProduceDate ,flotQuantity,fchrBatchCode FROM viewItemStocks WHERE ((((select ISNull(fchrValue,1) from Setting where ");
                strBuild.Append(" fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or ");
                strBuild.Append(" (select ISNULL(fchrValue,0) from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND ");
                strBuild.AppendFormat(" fbitNoUsed='0') AND (fchrItemID='{0}') AND fchrBatchCode='{1}' ", EscapeSql(fchrItemID), EscapeSql(fchrBatchCode));
                // The sort puts rows with a smaller fintIsNegative first, then earlier production
                // dates, with null dates sorted as the fixed literal. Ties go to larger quantities
                // first. The caller uses only the first row.
                strBuild.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),flotQuantity DESC ;");

                if (!fdtmProduceDate.Equals(""))
                {
                    strBuild.Append("SELECT fdtmProduceDate ,flotQuantity,fchrBatchCode FROM viewItemStocks WHERE ((((select ISNull(fchrValue,1) from Setting where ");
                    strBuild.Append(" fchrCode='IsCheckItemStocks') =0 and flotQuantity>0)Or ");
                    strBuild.Append(" (select ISNULL(fchrValue,0) from Setting where fchrCode='IsCheckItemStocks') =1) AND ftinItemModel='1' AND ");
                    strBuild.AppendFormat(" fbitNoUsed='0') AND (fchrItemID='{0}') AND fchrBatchCode='{1}' AND fdtmProduceDate='{2}' ", EscapeSql(fchrItemID), EscapeSql(fchrBatchCode), EscapeSql(fdtmProduceDate));
                    strBuild.Append(" ORDER BY fintIsNegative ,IsNull(fdtmProduceDate,'4444-04-04'),flotQuantity DESC ;");
                }
                // The caller reads the result tables by position, so the order of the SELECT
                // statements built above must be kept.
                dsOut = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, strBuild.ToString());

            }
            catch
            {
                dsOut = new DataSet();
            }
            return dsOut;
        }

        /// <summary>
        /// 检查明细表中的入库数量是否大于出库数量，大于给予提醒
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private bool CheckInQuantity(object sender, ExternalMethodCallArgs args)
        {
            // Active only on U8SCM when AllowStockInMoreThanStSaleOut is false; everywhere else it
            // returns true. For each detail row that is not deleted, it fetches the linked source
            // out-row and checks that the quantity still open there covers this row. Any
            // exception, including a source row that is not found, returns false without a
            // message.
            try
            {
                if (SysPara.GetString("BackSystem") == "U8SCM" && !SysPara.GetBoolean("AllowStockInMoreThanStSaleOut"))
                {
                    ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
                    DataTable dgTable = (grdGrid.DataSource as DataSet).Tables[ApplicationConstraints.DetailTableName];
                    foreach (DataRow _row in dgTable.Rows)
                    {
                        // A deleted row is skipped; the rows after it are still checked.
                        if (_row.RowState == DataRowState.Deleted)
                            continue;
                        string strSql = string.Format("select isnull(flotQuantity,0) as flotQuantity,isnull(flotInQuantity,0) as flotInQuantity from dbo.InOutVouchDetail where fchrInOutVouchDetailID='{0}'", EscapeSql(_row["fchrOutVouchDetailID"].ToString()));
                        DataTable dttmp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        // The quantity still open is the source flotQuantity minus its
                        // flotInQuantity. For example, a source of 10 with 7 already received
                        // leaves 3: a row of 4 fails, and a row of 3 passes.
                        if (double.Parse(dttmp.Rows[0]["flotQuantity"].ToString()) - double.Parse(dttmp.Rows[0]["flotInQuantity"].ToString()) < double.Parse(_row["flotQuantity"].ToString()))//出库数量减去已入数量
                        {
                            RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0106);
                            return false;
                        }
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 将出库单的数量写到入库单上
        /// </summary>
        /// <param name="recetiptId"></param>
        /// <returns></returns>
        private bool WriteInQuantity(string recetiptId)
        {
            // Adds the saved in-receipt's line quantities to the flotinquantity of their source
            // out-lines. The rows are read back from InOutVouchDetail by receipt ID, not from the
            // grid, so only stored lines count. Each line runs its own batch. An exception returns
            // false, and lines already processed stay updated.
            string strSql;
            DataTable dttmp;
            StringBuilder strBuild;
            try
            {
                strSql = string.Format("select flotQuantity,fchrOutVouchDetailID,fchrInOutVouchDetailID from dbo.InOutVouchDetail where fchrInOutVouchID='{0}'", EscapeSql(recetiptId));
                dttmp = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                foreach (DataRow _dr in dttmp.Rows)
                {
                    strBuild = new StringBuilder();

                    strBuild.Append("\tdeclare @outid uniqueidentifier \n declare @inquantity float\n");
                    // The batch reads the line's own link and quantity. When the link is present,
                    // it adds the quantity to the source line; for example, a source at 7 plus a
                    // line of 3 becomes 10. A line with no fchrOutVouchDetailID is skipped by the
                    // null test.
                    strBuild.AppendFormat(" select @outid=fchrOutVouchDetailID,@inquantity=isnull(flotquantity,0) from InOutVouchDetail where fchrInOutVouchDetailID='{0}'\n", EscapeSql(_dr["fchrInOutVouchDetailID"].ToString()));
                    strBuild.Append(" if not @outid is null  \n update inoutvouchdetail set flotinquantity=isnull(flotinquantity,0)+@inquantity where fchrinoutvouchdetailid= @outid\n");
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strBuild.ToString());
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// 单据保存并打印
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SaveAndPrintNew(object sender, ExternalMethodCallArgs args)
        {
            // Saves a new receipt and prints it. On a non-empty result, the fchrCode label is set
            // for the print to the code that GetPrimaryKeyAndNo reads from the save output. After
            // Print and ClearClick run, the label gets back the value it held before, so it ends
            // with that value rather than anything ClearClick set.
            HandleEvent he = args.HandleEvent;
            Control ctrlForm = sender as Control;
            XmlElement xmlNode = (XmlElement)args.ConfigNode;
            string _result = he.SaveMain(xmlNode, ctrlForm);
            if (_result != "")
            {
                string _ResultKeyValueOld = string.Empty;
                //单据编码控件
                Control ctrlcfchrCode = HandleEvent.FindControl("fchrCode", he.SourceForm);

                if (ctrlcfchrCode != null)
                {
                    ExLabel lableCode = ctrlcfchrCode as ExLabel;
                    if (lableCode != null)
                    {
                        string primaryKeyValue = string.Empty;
                        string keyValue = string.Empty;
                        // primaryKeyValue is filled but not used here; only keyValue, the saved
                        // code, goes onto the label.
                        he.GetPrimaryKeyAndNo(_result, string.Empty, "fchrCode", ref primaryKeyValue, ref keyValue);
                        _ResultKeyValueOld = lableCode.ControlValue;
                        lableCode.ControlValue = keyValue;
                    }
                }
                he.Print(xmlNode, ctrlForm);
                he.ClearClick(xmlNode, ctrlForm);

                if (ctrlcfchrCode != null)
                {
                    ExLabel lableCode = ctrlcfchrCode as ExLabel;
                    if (lableCode != null)
                    {
                        lableCode.ControlValue = _ResultKeyValueOld;
                    }
                }
            }
        }

        /// <summary>
        /// 单据保存并打印
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        public void SaveAndPrintEdit(object sender, ExternalMethodCallArgs args)
        {
            // Print and clear run only when SaveReceiptEdit reports success. That includes a
            // temporary receipt whose renumbering step returned true.
            HandleEvent he = args.HandleEvent;
            Control ctrlForm = sender as Control;
            XmlElement xmlNode = (XmlElement)args.ConfigNode;
            bool _result = SaveReceiptEdit(sender, args);
            if (_result)
            {
                he.Print(xmlNode, ctrlForm);
                he.ClearClick(xmlNode, ctrlForm);
            }
        }

        /// <summary>
        /// 验证已同步量不允许大于采购订单数量
        /// </summary>
        /// <param name="args"></param>
        /// <returns></returns>
        public bool CheckQuantity(ExternalMethodCallArgs args)
        {
            // Returns true unless fbitConsult is "1" and the title matches the store in-receipt.
            // In that case, every row of the grid's first table must have flotquantity no greater
            // than flotquantityout; for example, 5 against 4 fails. DataColumnCollection.Contains
            // ignores case, so the lower-case names also match differently cased columns.
            // Exceptions show warning RES_STR_INFO_0017, log the message, and return false.
            try
            {
                HandleEvent heekEvent = args.HandleEvent;
                ExTextBox isRequire = HandleEventHelper.FindControl("fbitConsult", heekEvent.SourceForm) as ExTextBox;
                if (isRequire.ControlValue != "1")
                    return true;
                if (heekEvent.SourceForm.Text.Contains(UFIDA_Retail_InputData.RES_STR_INFO_0131))
                {
                    ExUltraGrid grdGrid = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
                    DataTable dgTable = (grdGrid.DataSource as DataSet).Tables[0];
                    if (dgTable.Columns.Contains("flotquantity") && dgTable.Columns.Contains("flotquantityout"))
                    {
                        foreach (DataRow _dr in dgTable.Rows)
                        {
                            if (Convert.ToDouble(_dr["flotquantity"]) > Convert.ToDouble(_dr["flotquantityout"]))
                            {
                                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0105);
                                return false;
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0017);
                Logger.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// 检查来源单据是否被使用
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private bool CheckOutVouch(object sender, ExternalMethodCallArgs args)
        {
            // Checks whether the source out-receipt is still free. The inner query lists the
            // out-receipt IDs referenced by receipts whose fbitTempSave is 0. The outer count(*)
            // over inoutvouch is 0 only when the ID is not in that list. A result of "0" returns
            // true. Any other count, an empty result or an exception returns false, and callers
            // show their own warning for that.
            try
            {
                ExLabel fchrOutVouchID = HandleEvent.FindControl("fchrOutVouchID", args.HandleEvent.SourceForm) as ExLabel;
                string strSql = fchrOutVouchID.ControlValue;
                strSql = string.Format("select count(*) from inoutvouch where '{0}' IN (SELECT DISTINCT fchrOutVouchID FROM InOutVouch WHERE fchrOutVouchID IS NOT NULL and fbitTempSave=0)", EscapeSql(strSql));
                DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    if (dt.Rows[0][0].ToString() == "0")
                        return true;
                    else
                        return false;
                }
                return false;
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// AdjustPosition version of the temporary-save marking. A count other than 1 deletes the
        /// header matching ID and code and every AdjustPositionDetail row for the ID. Exceptions
        /// are swallowed.
        /// </summary>
        private void UpdateAdjustPositionRecetipt(string outXml, HandleEvent eventHandler)
        {
            XmlDocument Doc = new XmlDocument();
            try
            {
                Control ctl = eventHandler.SourceForm;
                Doc.LoadXml(outXml);
                string fchrAdjustPositionID = Doc.SelectSingleNode("Data/fchrAdjustPositionID").Attributes["Value"].Value;
                string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                String strSQL = string.Format("update AdjustPosition set fbitTempSave=1 where fchrAdjustPositionID='{0}' and fchrCode='{1}'", EscapeSql(fchrAdjustPositionID), EscapeSql(OldCode));
                int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (ret == 1)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                    ((frmMain)ctl).HasChanged = false;
                }
                else
                {
                    strSQL = string.Format("delete AdjustPosition where fchrAdjustPositionID='{0}' and fchrCode='{1}'\ndelete AdjustPositionDetail where fchrAdjustPositionID='{0}'", EscapeSql(fchrAdjustPositionID), EscapeSql(OldCode));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// Renumbers a temporarily saved AdjustPosition using a fixed rule name. The outcomes are
        /// the same as the other Clear methods: false for empty output or a number error, otherwise
        /// true.
        /// </summary>
        private bool ClearPositionRecetiptData(HandleEvent eventHandler, string outXml)
        {
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";
            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrAdjustPositionID = Doc.SelectSingleNode("Data/fchrAdjustPositionID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

            string strName = "货位调整单";

            string receiptCode = ReceiptNoRule.SetNewReceiptNo(strName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                if (fchrAdjustPositionID != "" && OldCode != "")
                {
                    string strSQL = string.Format("update AdjustPosition set fchrCode='{0}',fbitTempSave=0 where fchrAdjustPositionID='{1}' and fchrCode='{2}'", EscapeSql(receiptCode), EscapeSql(fchrAdjustPositionID), EscapeSql(OldCode));
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }

        /// <summary>
        /// 更新暂存表中、单据暂存标志
        /// </summary>
        /// <param name="outXml"></param>
        /// <param name="eventHandler"></param>
        private void UpdateVIPNoticeRecetipt(string outXml, HandleEvent eventHandler)
        {
            // Notices version of the temporary-save marking. A count other than 1 deletes the
            // Notices header matching ID and code and every VipNotices row for the ID.
            XmlDocument Doc = new XmlDocument();
            try
            {
                Control ctl = eventHandler.SourceForm;
                Doc.LoadXml(outXml);
                string fchrNoticeID = Doc.SelectSingleNode("Data/fchrNoticeID").Attributes["Value"].Value;
                string OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;
                string strSQL = string.Format("update Notices set fbitTempSave=1 where fchrNoticeID='{0}' and fchrCode='{1}'", EscapeSql(fchrNoticeID), EscapeSql(OldCode));
                int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                if (ret == 1)
                {
                    RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0104, OldCode));
                    ((frmMain)ctl).HasChanged = false;
                }
                else
                {
                    strSQL = string.Format("delete Notices where fchrNoticeID='{0}' and fchrCode='{1}'\ndelete VipNotices where fchrNoticeID='{0}'", EscapeSql(fchrNoticeID), EscapeSql(OldCode));
                    SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                }

            }
            catch
            {
            }
        }

        /// <summary>
        /// 更新暂存单据，生成正式单号
        /// </summary>
        /// <param name="eventHandler"></param>
        /// <param name="outXml"></param>
        private bool ClearVIPNoticeRecetiptData(HandleEvent eventHandler, string outXml)
        {
            // Renumbers a temporarily saved Notices receipt using a fixed rule name, in the same
            // way as the other Clear methods.
            if (outXml == null || outXml == "")
            {
                return false;
            }
            string receiptNo = "";
            XmlDocument Doc = new XmlDocument();
            Doc.LoadXml(outXml);
            String fchrNoticeID = Doc.SelectSingleNode("Data/fchrNoticeID").Attributes["Value"].Value;
            String OldCode = Doc.SelectSingleNode("Data/fchrCode").Attributes["Value"].Value;

            string strName = "VIP短信通知单";

            string receiptCode = ReceiptNoRule.SetNewReceiptNo(strName, System.DateTime.Today, ref receiptNo);
            if (receiptNo == "")
            {
                if (fchrNoticeID != "" && OldCode != "")
                {
                    string strSQL = string.Format("update Notices set fchrCode='{0}',fbitTempSave=0 where fchrNoticeID='{1}' and fchrCode='{2}'", EscapeSql(receiptCode), EscapeSql(fchrNoticeID), EscapeSql(OldCode));
                    int ret = SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, CommandType.Text, strSQL);
                    if (ret == 1)
                    {
                        RetailMessageBox.ShowInformation(string.Format(UFIDA_Retail_InputData.RES_STR_INFO_0103, receiptCode));
                    }
                }
                return true;
            }
            RetailMessageBox.ShowError(UFIDA_Retail_InputData.RES_STR_INFO_0101 + receiptNo);
            return false;
        }
        #endregion

        /// <summary>
        /// 绑定数据到grid
        /// </summary>
        /// <param name="args"></param>
        public void BindGridData(object sender, ExternalMethodCallArgs args)
        {
            // The error text from GetGridData is shown, but binding still goes ahead, so the grid
            // can receive a null DataSource.
            string ErrDesc = string.Empty;
            ExUltraGrid grfMain = HandleEventHelper.FindControl("NAME382", args.HandleEvent.SourceForm) as ExUltraGrid;
            DataSet GridDataSource = this.GetGridData(args.ConfigNode, ref ErrDesc);
            if (!string.IsNullOrEmpty(ErrDesc))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0100 + ErrDesc);
            }

            try
            {
                // DataSource is set through reflection on the grid's runtime type; an exception
                // from that setter is shown in a message instead of being thrown.
                grfMain.GetType().InvokeMember("DataSource",
                    BindingFlags.SetProperty,
                    null,
                    grfMain,
                    new object[] { GridDataSource });
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_InputData.RES_STR_INFO_0100 + ex.Message);
            }
        }

        /// <summary>
        /// 数据仓库取数
        /// </summary>
        private DataSet GetGridData(XmlNode Node, ref string ErrDesc)
        {
            // Loads grid data through SQLSource from the data template named in DataSourceLink,
            // using the PageSize and PageIndex attributes of the config node and an empty
            // KeyValue. GetReferData reports errors through ErrDesc. The attribute values are
            // placed directly into the request XML text.
            DataSet ds = new DataSet("Detail");

            UFIDA.Retail.DataAccess.SQLSource sqlSource = new UFIDA.Retail.DataAccess.SQLSource(SysPara.GetSysPara("SysConn").ToString());

            string dataSourceLink = Tools.GetStringAttribute((XmlElement)Node, "DataSourceLink");

            string strPageIndex = Tools.GetStringAttribute((XmlElement)Node, "PageIndex");

            string strPageSize = Tools.GetStringAttribute((XmlElement)Node, "PageSize");

            sqlSource.GetReferData(@"<Root TemplateName='" + dataSourceLink + "' KeyValue='' PageSize='" + strPageSize + "' PageIndex='" + strPageIndex + "'/>", ds, out ErrDesc);

            // A result without the detail table, or with no rows in it, becomes null, so callers
            // get null rather than an empty DataSet.
            if (ds == null || !ds.Tables.Contains(ApplicationConstraints.DetailTableName) || ds.Tables[ApplicationConstraints.DetailTableName].Rows.Count <= 0)
            {
                ds = null;
            }
            return ds;
        }

        /// <summary>
        /// Doubles each single quote so that a value stays inside a quoted T-SQL literal; for
        /// example, ab'c becomes ab''c. Null passes through as null, which string.Format and string
        /// concatenation both insert as an empty string.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }
    }
}
