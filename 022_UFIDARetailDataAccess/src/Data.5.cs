/*
 * Validates the serial numbers attached to a document before it is saved. It works on a DataSet
 * holding a Detail table, an optional Main header table and a serial table named by
 * ApplicationConstraints.SerialNoTableName. CheckSerialNo first clears or creates the
 * fchrErrorInfo column on the serial table and runs CheckDelDetailSerial. It then walks the
 * current detail rows and, for each item whose Item.fbitSerialNo flag is set, checks the serial
 * count against the quantity, looks for serials repeated within the document, and checks the
 * serials' stored state through database lookups chosen by the kind of header. Messages build up
 * in the caller's ErrDesc, and per-serial messages are also written to fchrErrorInfo. The method
 * returns true only when ErrDesc is empty at the end, or at once when Detail lacks fchrItemID or
 * fchrItemName.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace UFIDA.Retail.DataAccess
{
    public partial class Data
    {
        #region 序列号验证
        /// <summary>
        /// 保存单据时检查序列号
        /// </summary>
        /// <param name="ds">DataSet</param>
        /// <returns></returns>
        private Boolean CheckSerialNo(System.Data.DataSet ds, string strDetailPrimaryKey, ref string ErrDesc)
        {
            //如果不存在这两个字段，就不启用序列号管理，直接返回true
            if (!ds.Tables["Detail"].Columns.Contains("fchrItemID") || !ds.Tables["Detail"].Columns.Contains("fchrItemName"))
                return true;

            // The serial table is optional. When it is present, its fchrErrorInfo column is either
            // cleared row by row or created. After this, every later step can write messages into
            // that column, and only messages written by this run remain in it.
            if (ds.Tables.Contains(UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName))
            {
                if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                {
                    // Rows are visited by index over the whole collection, Deleted ones included.
                    // A Deleted row matches none of the three state tests below, and that matters
                    // because reading or writing a field of a deleted row throws.
                    for (int i = 0; i < ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows.Count; i++)
                    {
                        System.Data.DataRow drCurrent = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows[i];
                        if (drCurrent.RowState == System.Data.DataRowState.Added)
                        {
                            drCurrent["fchrErrorInfo"] = string.Empty;
                            // Clearing the message must not change how the row will be saved.
                            // AcceptChanges turns the Added row into Unchanged, and SetAdded puts
                            // it back to Added, so it is still inserted. Because the row is Added
                            // again, the Modified and Unchanged tests below do not match it a
                            // second time.
                            drCurrent.AcceptChanges();
                            drCurrent.SetAdded();
                        }
                        if (drCurrent.RowState == System.Data.DataRowState.Modified)
                        {
                            // A Modified row is already going to be updated, so the cleared value
                            // simply goes along with that update and no state change is needed.
                            drCurrent["fchrErrorInfo"] = string.Empty;
                        }
                        if (drCurrent.RowState == System.Data.DataRowState.Unchanged)
                        {
                            drCurrent["fchrErrorInfo"] = string.Empty;
                            // Assigning the empty string marks an Unchanged row as Modified.
                            // AcceptChanges right after returns it to Unchanged, so the reset
                            // alone never causes an update, and the empty string also becomes the
                            // row's original value.
                            drCurrent.AcceptChanges();
                        }
                    }
                }
                else
                {
                    // DataColumnCollection.Add with only a name creates a string column, so the
                    // message assignments later fit it. Existing rows start with DBNull in the new
                    // column.
                    ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Add("fchrErrorInfo");
                }
            }

            //若删除了表体，则判断删除的整行明细的序列号是否有修改和出库（即修改原单据和出库单据）
            this.CheckDelDetailSerial(ds, strDetailPrimaryKey, ref ErrDesc);
            //遍历所有明细行
            System.Data.DataRow[] drsD = ds.Tables["Detail"].Select(string.Empty, string.Empty, System.Data.DataViewRowState.CurrentRows);
            // drsD holds only current detail rows, since the CurrentRows filter leaves out Deleted
            // ones. Its index plus one is the row number shown in every message, so the numbering
            // counts only rows that are not deleted.
            for (int i = 0; i < drsD.Length; i++)
            {
                System.Data.DataRow drD = drsD[i];
                //(1)若此商品启用了序列号管理
                string strSQL = string.Format("SELECT fbitSerialNo FROM Item WHERE fchrItemID='{0}'", Convert.ToString(drD["fchrItemID"]).Replace("'", "''"));
                // The item ID goes into the SQL text with each single quote doubled, so A'B
                // becomes A''B and stays one string literal. ExecuteScalar yields null when no
                // Item row is found; the null test makes an unknown item count as not
                // serial-managed, and such a row is passed over with no message. One query is made
                // per current detail row.
                object o = Utility.SqlAccess.ExecuteScalar(Common.SysPara.ConnectionString, System.Data.CommandType.Text, strSQL);
                if (o != null && Common.Tools.GetBoolColumnValue(o))
                {
                    // Every path through this block ends in continue or break. The
                    // quantity-control test after it is therefore reached only when the item is
                    // serial-managed but the document carries no serial table.
                    if (ds.Tables.Contains(UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName))
                    {
                        // drsSN gathers the serial rows linked to this detail row through
                        // fchrReceiptDetailID, matched against the value of the key column the
                        // caller names in strDetailPrimaryKey.
                        System.Data.DataRow[] drsSN = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]));

                        // With the InOutVouchCtrlSN_Quantity setting on, a lower bound also
                        // applies: the number of serials must be at least the absolute quantity.
                        // With the setting off, a shortfall is allowed and only the upper bound
                        // below is checked.
                        if (Common.SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                        {

                            //条码必须与数量一致
                            if (drsSN == null || drsSN.Length == 0)
                            {
                                // Assignment replaces anything already in ErrDesc. The break ends
                                // the whole detail scan, so only the first failing row is
                                // reported, numbered i + 1.
                                ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0002, (i + 1));
                                break;
                            }
                            //序列号个数少于数量时返回错误
                            if (drsSN.Length < Math.Abs(Common.Tools.GetDblColumnValue(drD["flotQuantity"])))
                            {
                                // Math.Abs makes a negative quantity count by its size. For
                                // example, a quantity of -3 with 2 linked serials gives 2 < 3 and
                                // fails, while 3 serials pass this test.
                                ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0003, (i + 1));
                                break;
                            }


                        }
                        //(2)若序列号大于单据数量（流水帐界面未考虑仓位的情况），则保存时返回错误  条码必须与数量一致
                        if (drsSN.Length > Math.Abs(Common.Tools.GetDblColumnValue(drD["flotQuantity"])))
                        {
                            // This upper bound applies whatever the quantity setting is. With a
                            // quantity of 2, three linked serials fail here. Together with the
                            // lower bound above, quantity control demands exactly as many serials
                            // as a whole-number quantity.
                            ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0004, (i + 1));
                            break;
                        }
                        //(3)遍历序列号检查:
                        for (int j = 0; j < drsSN.Length; j++)
                        {
                            // The Select just below fetches every current serial row with the same
                            // fchrSN, this one included. A count above one therefore means the
                            // serial is used twice in this document.
                            System.Data.DataRow drSN = drsSN[j];
                            //每个序列号在序列表中是不能重复的,若在条码表中与当前单据中存在相同的序列号，则保存时返回错误 
                            System.Data.DataRow[] nDrSN = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrSN='{0}'", drSN["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);

                            List<DataRow> dr_list = new List<DataRow>();

                            foreach (DataRow item in nDrSN)
                            {
                                // DataTable.Select compares strings case-insensitively unless the
                                // table's CaseSensitive is set. This second comparison through
                                // GetStringColumnValue keeps only exact matches, and the list then
                                // replaces nDrSN, so the duplicate count uses exact matches only.
                                if (Common.Tools.GetStringColumnValue(item["fchrSN"]) == Common.Tools.GetStringColumnValue(drSN["fchrSN"]))
                                    dr_list.Add(item);
                            }

                            nDrSN = dr_list.ToArray();


                            // More than one exact match is a duplicate. sMsg is then built as a
                            // list of the other detail rows that hold the same serial.
                            if (nDrSN != null && nDrSN.Length > 1)
                            {
                                string sMsg = string.Empty;
                                for (int k = 0; k < nDrSN.Length; k++)
                                {
                                    System.Data.DataRow dr = nDrSN[k];
                                    // Each duplicate serial row is traced back to its detail row
                                    // through fchrReceiptDetailID in Detail's key column. If the
                                    // duplicate belongs to the same detail row as drD, it adds
                                    // nothing to the list.
                                    System.Data.DataRow[] currentDetailRows = ds.Tables["Detail"].Select(string.Format("{0}='{1}'", strDetailPrimaryKey, Common.Tools.GetStringColumnValue(dr["fchrReceiptDetailID"])));
                                    if (currentDetailRows != null && currentDetailRows.Length > 0)
                                    {
                                        foreach (System.Data.DataRow drCurrentDetail in currentDetailRows)
                                        {
                                            if (drCurrentDetail[strDetailPrimaryKey] != drD[strDetailPrimaryKey])
                                            {

                                                // The first entry uses one message format and later
                                                // entries another, joined with +=. The row number is
                                                // GetIndex against drsD plus one, matching the
                                                // numbering used by the other messages.
                                                if (string.IsNullOrEmpty(sMsg))
                                                    sMsg = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0005, (GetIndex(drsD, drCurrentDetail) + 1), Common.Tools.GetStringColumnValue(drCurrentDetail["fchrItemName"]));
                                                else
                                                    sMsg += string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0006, (GetIndex(drsD, drCurrentDetail) + 1), Common.Tools.GetStringColumnValue(drCurrentDetail["fchrItemName"]));
                                            }
                                        }

                                    }

                                }
                                // The duplicate message replaces ErrDesc rather than appending to
                                // it. It names this row's number, its item name, the serial and
                                // the collected list of other rows.
                                ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0007, (i + 1), Common.Tools.GetStringColumnValue(drD["fchrItemName"]), Common.Tools.GetStringColumnValue(drSN["fchrSN"]), sMsg);
                                if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                {
                                    // The state test keeps the write away from Deleted rows, where
                                    // setting a field throws.
                                    if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows[j].RowState == System.Data.DataRowState.Added
                                        || ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows[j].RowState == System.Data.DataRowState.Modified
                                        || ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows[j].RowState == System.Data.DataRowState.Unchanged)
                                        ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Rows[j]["fchrErrorInfo"] = ErrDesc;
                                }
                                // This break leaves only the loop over this row's serials, so one
                                // duplicate is reported per detail row. The status checks below
                                // still run and may append to ErrDesc, and the non-empty ErrDesc
                                // then stops the detail scan at the end of this block.
                                break;
                            }
                        }
                        // The status checks need both the InOutVouchCtrlSN_Status setting and a
                        // Main table. Without them, the row is judged only by the count and
                        // duplicate tests above.
                        if (Common.SysPara.GetBoolean("InOutVouchCtrlSN_Status") && ds.Tables.Contains("Main"))
                        {
                            System.Data.DataTable dtMain = ds.Tables["Main"];
                            // An empty Main table gives no header row to read. The break here ends
                            // the whole detail scan, leaving ErrDesc as it is.
                            if (dtMain.Rows.Count == 0)
                                break;
                            // bIsInput chooses which of the two large branches below runs: true
                            // checks serials as coming into stock, false as leaving or moving.
                            // Only the fchrVouchType path can leave it true, because the
                            // position-adjustment path sets it false and every other path breaks
                            // first.
                            Boolean bIsInput = true;
                            // Main row 0 is taken as the header. For the vouch type E01, the break
                            // ends the whole detail scan rather than skipping one row, so no later
                            // row is checked either.
                            if (dtMain.Columns.Contains("fchrVouchType"))
                            {
                                //调价，不检查序列号
                                if (dtMain.Rows[0]["fchrVouchType"].ToString() == "E01")
                                    break;
                                bIsInput = IsInput(dtMain.Rows[0]["fchrVouchType"].ToString());
                                // When Main also has fchrProfitAndLossID, the answer from
                                // GetProfitAndLossType replaces the one IsInput gave from the
                                // vouch type.
                                if (dtMain.Columns.Contains("fchrProfitAndLossID"))
                                {
                                    bIsInput = GetProfitAndLossType(dtMain.Rows[0]["fchrProfitAndLossID"].ToString());
                                }
                            }
                            else if (dtMain.Columns.Contains("fchrAdjustPositionID"))
                            {
                                //4.2 仓位调整检查序列号是否被改变
                                bIsInput = false;
                                // Only a Modified detail row of an adjustment with a non-empty
                                // fchrAdjustPositionID is compared with stored data. Any other row
                                // goes straight to CheckAdjustPositionSerial.
                                if (drD.RowState == System.Data.DataRowState.Modified && dtMain.Rows[0]["fchrAdjustPositionID"].ToString() != string.Empty)
                                {
                                    // GetAdjustPositionSerialNO is keyed by the adjustment ID and
                                    // this detail key, and only its first row is used. The
                                    // comparison order is batch code, then production date, then
                                    // the detail's fchrInPosID against the stored fchrPosID.
                                    DataTable dt = GetAdjustPositionSerialNO(dtMain.Rows[0]["fchrAdjustPositionID"].ToString(), drD[strDetailPrimaryKey].ToString());
                                    if (dt != null && dt.Rows.Count > 0)
                                    {
                                        if (drD["fchrbatchcode"].ToString() != dt.Rows[0]["fchrbatchcode"].ToString())
                                        {
                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0035, dt.Rows[0]["fchrSN"].ToString());
                                            // Each difference appends one message, and continue
                                            // moves to the next detail row. Only the first
                                            // difference is reported, and
                                            // CheckAdjustPositionSerial and the later checks are
                                            // skipped for this row. Because continue bypasses the
                                            // ErrDesc test at the end of the block, the scan goes
                                            // on until another serial-managed row reaches that
                                            // test and stops it.
                                            continue;
                                        }
                                        else if (drD["fdtmProduceDate"].ToString() != dt.Rows[0]["fdtmProduceDate"].ToString())
                                        {
                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0036, dt.Rows[0]["fchrSN"].ToString());
                                            continue;
                                        }
                                        else if (drD["fchrInPosID"].ToString() != dt.Rows[0]["fchrPosID"].ToString())
                                        {
                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0039, dt.Rows[0]["fchrSN"].ToString());
                                            continue;
                                        }
                                    }
                                }




                                // CheckAdjustPositionSerial receives the same ref ErrDesc. Control
                                // then falls through to the outbound branch because bIsInput is
                                // false.
                                CheckAdjustPositionSerial(ds, drD, dtMain, strDetailPrimaryKey, ref ErrDesc);
                            }
                            // 检查报废单中的序列号
                            else if (dtMain.Columns.Contains("fchrRetailReportID"))
                            {
                                this.CheckReportSerial(ds, drD, dtMain, strDetailPrimaryKey, ref ErrDesc);
                                // A header with fchrRetailReportID hands the row to
                                // CheckReportSerial. The break then stops the detail scan after
                                // this first serial-managed row, so CheckReportSerial is called at
                                // most once per run.
                                break;
                            }
                            else
                            {
                                // A header with none of the three recognised columns ends the
                                // detail scan without any status checks.
                                break;
                            }

                            // The inbound branch works in three steps. First, for an edited saved
                            // row, the stored batch, date and position of a serial are compared
                            // with the detail row. Next, deleted and changed serials are checked
                            // against the saved document. Last, each current serial is rejected
                            // when SNIsExists reports it, unless an IsSave-style check accepts it.
                            if (bIsInput)
                            {
                                if (drD.RowState == System.Data.DataRowState.Modified
                                    && dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty)
                                {
                                    // GetSerialNO is keyed by the saved document's
                                    // fchrInOutVouchID and this detail key, and only the first row
                                    // it returns is compared.
                                    DataTable dt = GetSerialNO(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), drD[strDetailPrimaryKey].ToString());
                                    if (dt != null && dt.Rows.Count > 0)
                                    {
                                        // The stored first serial must still be linked to this
                                        // detail row in the current data. If it was removed or
                                        // moved to another row, the batch, date and position
                                        // comparison below is skipped.
                                        System.Data.DataRow[] drchgSN = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrSN"])), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                        if (drchgSN.Length > 0)
                                        {
                                            // This is the same ordered comparison as in the
                                            // position-adjustment case, but here values are read
                                            // through GetStringColumnValue and fchrPosID is used
                                            // on both sides. The first difference appends its
                                            // message, and continue moves on to the next detail
                                            // row.
                                            if (Common.Tools.GetStringColumnValue(drD["fchrbatchcode"]) != Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrbatchcode"]))
                                            {
                                                ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0035, Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrSN"]));
                                                continue;
                                            }
                                            else if (Common.Tools.GetStringColumnValue(drD["fdtmProduceDate"]) != Common.Tools.GetStringColumnValue(dt.Rows[0]["fdtmProduceDate"]))
                                            {
                                                ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0036, Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrSN"]));
                                                continue;
                                            }
                                            else if (Common.Tools.GetStringColumnValue(drD["fchrPosID"]) != Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrPosID"]))
                                            {
                                                ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0037, Common.Tools.GetStringColumnValue(dt.Rows[0]["fchrSN"]));
                                                continue;
                                            }
                                        }

                                    }
                                }
                                //检查序列号4个字段和批次信息是否发生过变化，修改、删除时不允许修改原始序列号
                                DataTable dtChanges = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Copy();
                                // Copy keeps row states. DataTable.Copy gives a table with no
                                // DataSet, so putting it in its own DataSet makes
                                // dtChanges.DataSet non-null and lets HasChanges look at the
                                // serial table alone rather than the whole document.
                                DataSet currentDs = new DataSet();
                                currentDs.Tables.Add(dtChanges);
                                if (dtChanges.DataSet.HasChanges(System.Data.DataRowState.Deleted))
                                {
                                    DataTable dtDeletedChanges = null;
                                    dtDeletedChanges = dtChanges.GetChanges(System.Data.DataRowState.Deleted);
                                    // GetChanges(Deleted) returns a separate table of the deleted
                                    // rows. RejectChanges on it restores them as Unchanged rows
                                    // with their original values, which can then be read and
                                    // filtered; the caller's table is not touched. The HasChanges
                                    // test above means GetChanges has rows to return.
                                    dtDeletedChanges.RejectChanges();
                                    if (dtDeletedChanges != null)
                                    {
                                        // Only deleted serials that belonged to this detail row
                                        // are examined; the filter runs on the restored original
                                        // fchrReceiptDetailID.
                                        System.Data.DataRow[] drDeleteSN = dtDeletedChanges.Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty);
                                        foreach (DataRow dr in drDeleteSN)
                                        {
                                            if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty)
                                            {
                                                // For a saved in/out document, the removed serial is
                                                // searched for among all current serial rows, so a
                                                // serial moved to another detail row is still found.
                                                DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format(" fchrSN='{0}'", dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                Boolean isCurrentSN = false;
                                                // isCurrentSN becomes true only when the detail row
                                                // is not new and the serial has really left it. That
                                                // means no current row holds the serial, or the
                                                // first holder's fchrReceiptDetailID matches no
                                                // Detail row's fchrInOutVouchDetailID, or IsEquals
                                                // rejects that Detail row against this key. For an
                                                // Added detail row it stays false, and no
                                                // stored-document check is made.
                                                if (drD.RowState != System.Data.DataRowState.Added)
                                                {
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        isCurrentSN = true;
                                                    }
                                                    else
                                                    {
                                                        // This lookup uses Detail's fchrInOutVouchDetailID
                                                        // column rather than strDetailPrimaryKey, so Detail
                                                        // must have that column whenever this path is
                                                        // reached.
                                                        DataRow[] drOrginalList = ds.Tables["Detail"].Select(string.Format("fchrInOutVouchDetailID='{0}'", drsCurrentSNList[0]["fchrReceiptDetailID"]));
                                                        if (drOrginalList.Length == 0)
                                                        {
                                                            isCurrentSN = true;
                                                        }
                                                        else
                                                        {
                                                            if (!IsEquals(drOrginalList[0], Common.Tools.GetStringColumnValue(drD[strDetailPrimaryKey])))
                                                                isCurrentSN = true;
                                                        }
                                                    }
                                                }
                                                if (isCurrentSN && IsExitsSerialNO(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString()))
                                                {
                                                    // RES_STR_INFO_0034 is appended only if the same
                                                    // formatted text is not already in ErrDesc, because
                                                    // the deleted and modified passes can both name one
                                                    // serial. Either continue moves on to the next
                                                    // deleted serial and skips the profit-and-loss test.
                                                    if (ErrDesc.Contains(string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString())))
                                                    {
                                                        continue;
                                                    }
                                                    else
                                                    {
                                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString());
                                                        continue;
                                                    }
                                                }

                                            }
                                            if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty)
                                            {
                                                // For a profit-and-loss document, the test is
                                                // narrower. The serial counts as removed only when
                                                // no current row of this same detail holds it, and
                                                // then IsExitsProfitSerialNO decides whether to
                                                // append. No repeated-message test is made here.
                                                DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                if (drsCurrentSNList.Length == 0)
                                                {
                                                    if (IsExitsProfitSerialNO(dtMain.Rows[0]["fchrProfitAndLossID"].ToString(), dr["fchrSN"].ToString()))
                                                    {
                                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString());
                                                    }
                                                }
                                            }

                                        }
                                    }
                                }
                                if (dtChanges.DataSet.HasChanges(System.Data.DataRowState.Modified))
                                {
                                    DataTable dtModifyChanges = null;
                                    dtModifyChanges = dtChanges.GetChanges(System.Data.DataRowState.Modified);
                                    // The same copy is asked for Modified rows. RejectChanges on
                                    // the extracted table brings back each row's original values,
                                    // so the serial as it was before editing is what gets checked.
                                    dtModifyChanges.RejectChanges();
                                    if (dtModifyChanges != null)
                                    {
                                        DataRow[] drModifyList = null;
                                        //4.2 在专卖门店中还能修改以前的单据，所以需要取原始值
                                        if (IsOwnedNCStore())
                                        {
                                            // In the IsOwnedNCStore mode, the rows to check come
                                            // from GetOriginalRows, fed with this detail's current
                                            // serial rows and key, instead of from the changed-row
                                            // copy.
                                            DataRow[] currentDetailSNRows = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                            drModifyList = GetOriginalRows(ds, dtMain, currentDetailSNRows, Common.Tools.GetStringColumnValue(drD[strDetailPrimaryKey]));
                                        }
                                        else
                                        {
                                            // Otherwise, the rows are the restored modified
                                            // serials whose original fchrReceiptDetailID is this
                                            // detail's key.
                                            drModifyList = dtModifyChanges.Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty);

                                        }
                                        // Each original serial then goes through the same tests as
                                        // the deleted ones: the wider search for a saved in/out
                                        // document and the same-detail search for profit and loss.
                                        foreach (DataRow dr in drModifyList)
                                        {
                                            if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty)
                                            {

                                                DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format(" fchrSN='{0}'", dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                Boolean isCurrentSN = false;
                                                if (drD.RowState != System.Data.DataRowState.Added)
                                                {
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        isCurrentSN = true;
                                                    }
                                                    else
                                                    {
                                                        DataRow[] drOrginalList = ds.Tables["Detail"].Select(string.Format("fchrInOutVouchDetailID='{0}'", drsCurrentSNList[0]["fchrReceiptDetailID"]));
                                                        if (drOrginalList.Length == 0)
                                                        {
                                                            isCurrentSN = true;
                                                        }
                                                        else
                                                        {
                                                            if (!IsEquals(drOrginalList[0], Common.Tools.GetStringColumnValue(drD[strDetailPrimaryKey])))
                                                                isCurrentSN = true;
                                                        }
                                                    }
                                                }
                                                if (isCurrentSN && IsExitsSerialNO(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString()))
                                                {
                                                    // The Contains test keeps the message from repeating
                                                    // when the same serial was already reported from the
                                                    // deleted rows.
                                                    if (ErrDesc.Contains(string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString())))
                                                    {
                                                        continue;
                                                    }
                                                    else
                                                    {
                                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString());
                                                        continue;
                                                    }
                                                }
                                            }
                                            if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty)
                                            {
                                                DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                if (drsCurrentSNList.Length == 0)
                                                {
                                                    if (IsExitsProfitSerialNO(dtMain.Rows[0]["fchrProfitAndLossID"].ToString(), dr["fchrSN"].ToString()))
                                                    {
                                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0034, dr["fchrSN"].ToString());
                                                    }
                                                }
                                            }
                                        }
                                    }

                                }
                                //若在条码表或串码仓位表中已经存在同样一条记录，则保存失败

                                System.Data.DataRow[] drSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName]
                                    .Select(string.Format("fchrReceiptDetailID='{0}'",
                                                              drD[strDetailPrimaryKey]), string.Empty,
                                            System.Data.DataViewRowState.CurrentRows);
                                // Every current serial of this detail row is checked against
                                // stored data, using the item ID and the ten free fields taken
                                // from the detail row.
                                foreach (DataRow dr in drSNList)
                                {
                                    // Column lookup by name falls back to a case-insensitive
                                    // match, so fchritemid finds fchrItemID. Detail must still
                                    // contain the fchrfree1 to fchrfree10 columns, or the indexer
                                    // throws.
                                    string str_fchrItemID = Common.Tools.GetStringColumnValue(drD["fchritemid"]);
                                    string str_free1 = Common.Tools.GetStringColumnValue(drD["fchrfree1"]);
                                    string str_free2 = Common.Tools.GetStringColumnValue(drD["fchrfree2"]);
                                    string str_free3 = Common.Tools.GetStringColumnValue(drD["fchrfree3"]);
                                    string str_free4 = Common.Tools.GetStringColumnValue(drD["fchrfree4"]);
                                    string str_free5 = Common.Tools.GetStringColumnValue(drD["fchrfree5"]);
                                    string str_free6 = Common.Tools.GetStringColumnValue(drD["fchrfree6"]);
                                    string str_free7 = Common.Tools.GetStringColumnValue(drD["fchrfree7"]);
                                    string str_free8 = Common.Tools.GetStringColumnValue(drD["fchrfree8"]);
                                    string str_free9 = Common.Tools.GetStringColumnValue(drD["fchrfree9"]);
                                    string str_free10 = Common.Tools.GetStringColumnValue(drD["fchrfree10"]);

                                    // The empty blocks accept the serial. If IsSave (here without
                                    // batch and date), IsSaveProfitAndLoss or
                                    // IsSavechrAdjustPosition finds it for the saved header, the
                                    // serial is left alone. Only when none of them applies does
                                    // the SNIsExists test decide.
                                    if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty &&
                                        IsSave(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString(), str_fchrItemID, str_free1, str_free2,
                                               str_free3, str_free4, str_free5, str_free6, str_free7, str_free8, str_free9, str_free10))
                                    {
                                    }
                                        //盘盈盘亏不检查序列号
                                    else if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty && IsSaveProfitAndLoss(dtMain.Rows[0]["fchrProfitAndLossID"].ToString(), dr["fchrSN"].ToString()))
                                    {
                                    }
                                        //仓位调整不检查序列号
                                    else if (dtMain.Columns.Contains("fchrAdjustPositionID") && dtMain.Rows[0]["fchrAdjustPositionID"].ToString() != string.Empty && IsSavechrAdjustPosition(dtMain.Rows[0]["fchrAdjustPositionID"].ToString(), dr["fchrSN"].ToString()))
                                    {
                                    }
                                    else
                                    {

                                        string strSN = dr["fchrSN"].ToString();
                                        // For an inbound document, a serial that SNIsExists
                                        // reports is an error. The message goes on the serial row
                                        // and is appended to ErrDesc, and the loop goes on so that
                                        // every such serial is listed.
                                        if (SNIsExists(strSN))
                                        {
                                            //错误信息处理
                                            if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                                dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0030, strSN);
                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0030, strSN);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // 加上fbitTempSave判断，因为编辑红冲调价单时传入的是原单号，会与自动生成的vouchercode相同
                                if (dtMain.Columns.Contains("fbitTempSave") && Common.Tools.GetBoolColumnValue(dtMain.Rows[0]["fbitTempSave"]) == false)
                                {
                                    // sn validations include delete action and modify action.
                                    // merge serial on above two actions, we only focus on current returned datarows after serials edit action.
                                    // here is the validation for delete action.
                                    DataTable dtChanges = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Copy();
                                    // These outbound delete and modify checks run only when Main
                                    // has fbitTempSave and it is false; a missing column skips
                                    // them. The copy again goes into its own DataSet so HasChanges
                                    // looks at the serial table only.
                                    DataSet currentDs = new DataSet();
                                    currentDs.Tables.Add(dtChanges);
                                    if (dtChanges.DataSet.HasChanges(System.Data.DataRowState.Deleted))
                                    {
                                        DataTable dtDeletedChanges = null;
                                        dtDeletedChanges = dtChanges.GetChanges(System.Data.DataRowState.Deleted);
                                        // As in the inbound branch, RejectChanges on the extracted
                                        // deleted rows makes their original values readable
                                        // without touching the caller's table.
                                        dtDeletedChanges.RejectChanges();
                                        if (dtDeletedChanges != null)
                                        {
                                            System.Data.DataRow[] drDeleteSN = dtDeletedChanges.Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty);
                                            foreach (DataRow dr in drDeleteSN)
                                            {
                                                if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty)
                                                {
                                                    // Here a removed serial counts only when no current
                                                    // row of the same detail holds it. If SNIsExists
                                                    // then reports the serial, RES_STR_INFO_0040 is
                                                    // appended.
                                                    DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        if (SNIsExists(dr["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0040, dr["fchrSN"].ToString());
                                                            // The continue skips the profit-and-loss test for
                                                            // this serial, so a deleted serial of a saved in/out
                                                            // document adds at most one message here.
                                                            continue;
                                                        }

                                                    }

                                                }
                                                // A header carrying only fchrProfitAndLossID gets
                                                // the same same-detail search and SNIsExists test,
                                                // with the same message.
                                                if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty)
                                                {
                                                    DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        if (SNIsExists(dr["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0040, dr["fchrSN"].ToString());
                                                        }
                                                    }
                                                }

                                            }
                                        }
                                    }
                                    if (dtChanges.DataSet.HasChanges(System.Data.DataRowState.Modified))
                                    {
                                        DataTable dtModifyChanges = null;
                                        dtModifyChanges = dtChanges.GetChanges(System.Data.DataRowState.Modified);
                                        dtModifyChanges.RejectChanges();
                                        if (dtModifyChanges != null)
                                        {
                                            // As in the inbound branch, the original rows come
                                            // either from GetOriginalRows in the IsOwnedNCStore
                                            // mode or from the restored modified copy filtered by
                                            // this detail's key.
                                            DataRow[] drModifyList = null;
                                            //4.2 在专卖门店中还能修改以前的单据，所以需要取原始值
                                            if (IsOwnedNCStore())
                                            {
                                                DataRow[] currentDetailSNRows = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                drModifyList = GetOriginalRows(ds, dtMain, currentDetailSNRows, Common.Tools.GetStringColumnValue(drD[strDetailPrimaryKey]));
                                            }
                                            else
                                            {
                                                drModifyList = dtModifyChanges.Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty);

                                            }
                                            // Each original serial gets the same same-detail
                                            // search and SNIsExists test as the deleted ones,
                                            // appending RES_STR_INFO_0040 when the test is met.
                                            foreach (DataRow dr in drModifyList)
                                            {
                                                if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty)
                                                {
                                                    DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        if (SNIsExists(dr["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0040, dr["fchrSN"].ToString());
                                                            continue;
                                                        }
                                                    }
                                                }
                                                if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty)
                                                {
                                                    DataRow[] drsCurrentSNList = ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}' and fchrSN='{1}'", drD[strDetailPrimaryKey], dr["fchrSN"]), string.Empty, System.Data.DataViewRowState.CurrentRows);
                                                    if (drsCurrentSNList.Length == 0)
                                                    {
                                                        if (SNIsExists(dr["fchrSN"].ToString()))
                                                        {
                                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0040, dr["fchrSN"].ToString());
                                                        }
                                                    }
                                                }
                                            }
                                        }

                                    }
                                }
                                //检查序列号4个字段和批次信息是否UNIQUE，且条码表中必须存在
                                foreach (DataRow dr in ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Select(string.Format("fchrReceiptDetailID='{0}'", drD[strDetailPrimaryKey]), string.Empty, System.Data.DataViewRowState.CurrentRows))
                                {
                                    // Every current serial of the detail row is checked against
                                    // stock. Besides the item ID and free fields, the batch code
                                    // and production date join the match; they are read through
                                    // lower-case names that resolve by the case-insensitive
                                    // lookup.
                                    string strSN = dr["fchrSN"].ToString();
                                    string str_fchrItemID = Common.Tools.GetStringColumnValue(drD["fchritemid"]);
                                    string str_free1 = Common.Tools.GetStringColumnValue(drD["fchrfree1"]);
                                    string str_free2 = Common.Tools.GetStringColumnValue(drD["fchrfree2"]);
                                    string str_free3 = Common.Tools.GetStringColumnValue(drD["fchrfree3"]);
                                    string str_free4 = Common.Tools.GetStringColumnValue(drD["fchrfree4"]);
                                    string str_free5 = Common.Tools.GetStringColumnValue(drD["fchrfree5"]);
                                    string str_free6 = Common.Tools.GetStringColumnValue(drD["fchrfree6"]);
                                    string str_free7 = Common.Tools.GetStringColumnValue(drD["fchrfree7"]);
                                    string str_free8 = Common.Tools.GetStringColumnValue(drD["fchrfree8"]);
                                    string str_free9 = Common.Tools.GetStringColumnValue(drD["fchrfree9"]);
                                    string str_free10 = Common.Tools.GetStringColumnValue(drD["fchrfree10"]);
                                    string str_batchno = Common.Tools.GetStringColumnValue(drD["fchrbatchcode"]);
                                    string str_producedate = Common.Tools.GetStringColumnValue(drD["fdtmproducedate"]);

                                    //isposmanage=1， 当前单据在mdl主表fchrInOutVouchID是否为空，若不为空，则调用IsSave判断是否修改串码。
                                    if (Common.SysPara.GetBoolean("IsPosManage"))
                                    {
                                        // With IsPosManage on, the test depends on Detail's
                                        // columns. Without fchrPosID, Detail either has separate
                                        // out-positions or is matched with no position. A
                                        // profit-and-loss header matches by position name, and
                                        // otherwise fchrPosID is used.
                                        if (!ds.Tables["Detail"].Columns.Contains("fchrPosID"))
                                        {
                                            // 出入仓位分开
                                            if (ds.Tables["Detail"].Columns.Contains("fchrOutPosID") && ds.Tables["Detail"].Columns.Contains("fchrAdjustPositionID"))
                                            {
                                                // Main row 0 must have fchrAdjustPositionID here,
                                                // since it is read without a column test. A serial
                                                // that IsSavechrAdjustPosition finds at this
                                                // out-position is accepted. Otherwise
                                                // SNIsExistsByPosID must find it at fchrOutPosID
                                                // with all item attributes, or RES_STR_INFO_0031 is
                                                // recorded.
                                                if (dtMain.Rows[0]["fchrAdjustPositionID"].ToString() != string.Empty && IsSavechrAdjustPosition(dtMain.Rows[0]["fchrAdjustPositionID"].ToString(), dr["fchrSN"].ToString(), drD["fchrOutPosID"].ToString()))
                                                    continue;
                                                else if (!SNIsExistsByPosID(strSN, drD["fchrOutPosID"].ToString(), str_fchrItemID, str_free1, str_free2,
                                                                            str_free3, str_free4, str_free5, str_free6, str_free7, str_free8, str_free9, str_free10, str_batchno, str_producedate))
                                                {
                                                    //错误信息处理
                                                    if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                                        dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                                    ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                                }
                                            }
                                            else if (!SNIsExistsByPosID(strSN, string.Empty, str_fchrItemID, str_free1, str_free2,
                                                                            str_free3, str_free4, str_free5, str_free6, str_free7, str_free8, str_free9, str_free10, str_batchno, str_producedate) && !(dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty && IsSave(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString(),
                                                                                                                                                                                                                                                                string.Empty, str_fchrItemID,
                                                                                                                                                                                                                                                                str_free1, str_free2, str_free3,
                                                                                                                                                                                                                                                                str_free4, str_free5, str_free6,
                                                                                                                                                                                                                                                                str_free7, str_free8, str_free9,
                                                                                                                                                                                                                                                                str_free10, str_batchno, str_producedate)))
                                            {
                                                //错误信息处理
                                                if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                                    dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                                // This message needs both tests to fail:
                                                // SNIsExistsByPosID with an empty position, and
                                                // IsSave for the saved document. Main must have
                                                // fchrInOutVouchID here, as it is read without a
                                                // column test, and an empty value leaves only the
                                                // first test.
                                                ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                            }

                                        }
                                        else if (dtMain.Columns.Contains("fchrProfitAndLossID"))
                                        {
                                            // For profit and loss, the position is matched by
                                            // fchrPosName. IsSaveProfitAndLoss can accept the
                                            // serial outright; otherwise SNIsExistsByPosName must
                                            // find it with all attributes.
                                            if (dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty && IsSaveProfitAndLoss(dtMain.Rows[0]["fchrProfitAndLossID"].ToString(), dr["fchrSN"].ToString(), drD["fchrPosName"].ToString()))
                                                continue;
                                            else if (!SNIsExistsByPosName(strSN, drD["fchrPosName"].ToString(), str_fchrItemID, str_free1, str_free2,
                                                                              str_free3, str_free4, str_free5, str_free6, str_free7, str_free8, str_free9, str_free10, str_batchno, str_producedate))
                                            {
                                                //错误信息处理
                                                if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                                    dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                                ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                            }
                                        }
                                        else if (!(dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty && IsSave(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString(),
                                                                                                                           drD["fchrPosID"].ToString(),
                                                                                                                           str_fchrItemID, str_free1, str_free2,
                                                                                                                           str_free3, str_free4, str_free5,
                                                                                                                           str_free6, str_free7, str_free8,
                                                                                                                           str_free9, str_free10, str_batchno, str_producedate)) && !SNIsExistsByPosID(strSN, drD["fchrPosID"].ToString(), str_fchrItemID, str_free1, str_free2,
                                                                              str_free3, str_free4, str_free5, str_free6, str_free7, str_free8, str_free9, str_free10, str_batchno, str_producedate))
                                        {
                                            //错误信息处理
                                            if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                                dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                            // The error needs both tests to fail: IsSave does not
                                            // accept the serial at fchrPosID for the saved
                                            // document, and SNIsExistsByPosID does not find it at
                                            // that position. An empty fchrInOutVouchID leaves only
                                            // the SNIsExistsByPosID test.
                                            ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0031, strSN);
                                        }
                                    }
                                    else if (dtMain.Columns.Contains("fchrInOutVouchID") && dtMain.Rows[0]["fchrInOutVouchID"].ToString() != string.Empty && IsSave(dtMain.Rows[0]["fchrInOutVouchID"].ToString(), dr["fchrSN"].ToString(),
                                                                                                                     str_fchrItemID, str_free1, str_free2,
                                                                                                                     str_free3, str_free4, str_free5,
                                                                                                                     str_free6, str_free7, str_free8,
                                                                                                                     str_free9, str_free10, str_batchno, str_producedate))
                                    {
                                    }
                                        //盘盈盘亏不检查序列号
                                    else if (dtMain.Columns.Contains("fchrProfitAndLossID") && dtMain.Rows[0]["fchrProfitAndLossID"].ToString() != string.Empty && IsSaveProfitAndLoss(dtMain.Rows[0]["fchrProfitAndLossID"].ToString(), dr["fchrSN"].ToString()))
                                    {
                                    }
                                        //仓位调整不检查序列号
                                    else if (dtMain.Columns.Contains("fchrAdjustPositionID") && dtMain.Rows[0]["fchrAdjustPositionID"].ToString() != string.Empty && IsSavechrAdjustPosition(dtMain.Rows[0]["fchrAdjustPositionID"].ToString(), dr["fchrSN"].ToString()))
                                    {
                                    }
                                        //后面为新增的情况
                                    else if (!SNIsExists(strSN, str_fchrItemID, str_free1, str_free2,
                                                         str_free3, str_free4, str_free5, str_free6, str_free7,
                                                         str_free8, str_free9, str_free10, str_batchno, str_producedate))
                                    {
                                        //错误信息处理
                                        if (ds.Tables[UFIDA.Retail.Common.ApplicationConstraints.SerialNoTableName].Columns.Contains("fchrErrorInfo"))
                                            dr["fchrErrorInfo"] = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0032, strSN);
                                        // Without position management, the chain follows the
                                        // inbound one, but IsSave gets batch and date and the last
                                        // test is reversed. A serial that no accept check covers
                                        // fails when SNIsExists with all attributes does not find
                                        // it.
                                        ErrDesc += Environment.NewLine + string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0032, strSN);
                                    }
                                }
                            }
                        }
                        // Any text in ErrDesc stops the scan at this row, whatever set it: this
                        // row's checks, an earlier row's continue, or CheckDelDetailSerial. Only
                        // an empty ErrDesc moves on to the next detail row.
                        if (string.IsNullOrEmpty(ErrDesc))
                            continue;
                        break;
                    }
                    // This is reached only for a serial-managed item when no serial table exists.
                    // With quantity control on, that is an error: the assignment replaces ErrDesc
                    // with the no-serial message for row i + 1, and the scan stops.
                    if (Common.SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                    {
                        ErrDesc = string.Format(UFIDA_Retail_DataAccess.RES_STR_INFO_0002, (i + 1));
                        break;
                    }
                }
            }
            // The result depends only on ErrDesc, so a caller must pass it empty to get true for a
            // document that passes every check.
            if (string.IsNullOrEmpty(ErrDesc))
                return true;
            return false;
        }
        #endregion
    }
}
