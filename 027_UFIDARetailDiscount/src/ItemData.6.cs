/*
 * Validates the detail lines of a retail sales voucher before it is saved, and holds voucher-level
 * state such as presell status, dates and store codes. CheckFreeDatas runs one line through a
 * chain of checks: serial, stored-card and gift-token numbers kept in sibling tables of the owning
 * DataSet, then batch or produce date, required free items, empty user-defined columns and the
 * position ID. It returns false at the first failure and, for saved lines, highlights the grid row
 * and shows a message. CheckFreeSuccee and CheckPromotionGroupFreeSuccee call it once per line.
 * Serial lookups go through SNIsExists or SNIsExistsByPosID, which build queries with
 * AppendFilter, CreateParameter and ExecuteQuery.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Promotion;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Discount
{
    public partial class ItemData : System.Data.DataTable
    {
        /// <summary>
        /// 检查商品免费明细数据是否满足条件
        /// </summary>
        /// <param name="objNewMdlItem">ModelItem类</param>
        /// <param name="isNewItem">是否为新建的单据</param>
        /// <returns>bool</returns>
        public Boolean CheckFreeDatas(ModelItem objNewMdlItem, bool isNewItem)
        {
            // Never set to true, so every early `return isReturn` below reports failure; only the
            // final `return true` reports success.
            Boolean isReturn = false;
            int rowNum = 0;  //第几行
            // Messages show a 1-based row number: RowIndex 0 is shown as row 1.
            rowNum = objNewMdlItem.RowIndex + 1;

            // IsSerialNO is read as an integer and the serial section runs only when it equals 1;
            // the other two flags are read as booleans.
            int isSerialNO = Tools.GetIntSysPara("IsSerialNO");
            bool IsStoredCard = Tools.GetBoolSysPara("IsStoredCard");
            bool IsGiftToken = Tools.GetBoolSysPara("IsGiftToken");

            // When isSupend is set, the serial, stored-card and gift-token sections are skipped,
            // but the batch, free-item, user-defined-column and position checks below still run.
            if (!isSupend)
            {
                #region 序列号
                if (isSerialNO == 1)
                {
                    // Serial numbers are checked only when PresellState is 0 or 3.
                    if (this.PresellState == 0
                        || this.PresellState == 3
                        )
                    {
                        if (objNewMdlItem.IsSerialNo) //是虚拟或实物序列号
                        {
                            // When this table belongs to no DataSet, the else branch below fails
                            // the line, because there is no table to find serial rows in.
                            if (this.DataSet != null)
                            {
                                // DataSet.Tables returns null for a missing table name, which the
                                // next check and the condition below handle.
                                DataTable objDTSerialNo = DataSet.Tables["DTSerialNo"];
                                DataRow[] objDTRows = null;
                                if (objDTSerialNo != null)
                                {
                                    // Picks the serial rows that belong to this detail line by
                                    // matching their receipt detail ID against the line's
                                    // RetailVouchDetailID.
                                    objDTRows = objDTSerialNo.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'");
                                }
                                // No serial rows fail the line only when InOutVouchCtrlSN_Quantity
                                // is on; with it off, control falls through to the stored-card and
                                // later sections.
                                if (objDTSerialNo == null || objDTRows == null || objDTRows.Length == 0)
                                {
                                    if (SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                                    {
                                        // New lines fail silently; only lines being saved get a
                                        // selected grid row and a message.
                                        if (!isNewItem)
                                        {
                                            SelecteGuidRow(objNewMdlItem.RowIndex);
                                            MessageBox("保存单据", "BCDJ0009", rowNum.ToString(), objNewMdlItem.ItemName);
                                        }
                                        return isReturn;
                                    }
                                }
                                else
                                {
                                    // When serial rows exist, count and existence checks apply
                                    // only to lines being saved (isNewItem false).
                                    if (!isNewItem)
                                    {
                                        if (SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                                        {
                                            // Quantity is compared by absolute value so that
                                            // negative return quantities also work: a quantity of
                                            // -3 needs exactly 3 serial rows.
                                            if (objDTRows.Length != Math.Abs(Tools.GetIntColumnValue(objNewMdlItem.Quantity)))
                                            {
                                                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0040, rowNum));
                                                return false;
                                            }
                                        }
                                        else
                                        {
                                            // With quantity control off, fewer serials than the
                                            // quantity is allowed, but more is not: quantity 2
                                            // passes with 1 serial row and fails with 3.
                                            if (objDTRows.Length > Math.Abs(Tools.GetIntColumnValue(objNewMdlItem.Quantity)))
                                            {
                                                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0041, rowNum));
                                                return false;
                                            }
                                        }
                                        string fchrSN = "";
                                        // The line's produce date is read once and used in every
                                        // serial lookup below.
                                        string fdtmProduceDate = objNewMdlItem.ProduceDate;
                                        for (int k = 0; k < objDTRows.Length; k++)
                                        {
                                            fchrSN = objDTRows[k]["fchrSN"].ToString();
                                            // Serial existence is checked against the database
                                            // only when InOutVouchCtrlSN_Status is on.
                                            if (SysPara.GetBoolean("InOutVouchCtrlSN_Status"))
                                            {
                                                // A sale line's serial must already exist with
                                                // matching item attributes; a return line's serial,
                                                // checked in the else branch, must not exist at all.
                                                if (!objNewMdlItem.IsReturn)
                                                {
                                                    // With IsPosManage on, the lookup also filters on
                                                    // the line's position ID and on the attributes the
                                                    // item actually uses.
                                                    if (SysPara.GetBoolean("IsPosManage"))
                                                    {
                                                        if (!SNIsExistsByPosID(fchrSN, objNewMdlItem.PosID, objNewMdlItem.ItemID,
                                                            objNewMdlItem.ItemRow["fchrfree1"].ToString(), objNewMdlItem.ItemRow["fchrfree2"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrfree3"].ToString(), objNewMdlItem.ItemRow["fchrfree4"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrfree5"].ToString(), objNewMdlItem.ItemRow["fchrfree6"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrfree7"].ToString(), objNewMdlItem.ItemRow["fchrfree8"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrfree9"].ToString(), objNewMdlItem.ItemRow["fchrfree10"].ToString(),
                                                            objNewMdlItem.BatchCode, fdtmProduceDate))
                                                        {
                                                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0037, rowNum));
                                                            // The message text is also written into the serial
                                                            // row's fchrErrorInfo column, so the entry that
                                                            // failed is marked; the loop stops at the first bad
                                                            // serial.
                                                            objDTRows[k]["fchrErrorInfo"] = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0037, rowNum);
                                                            return false;
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Without position management, every non-empty free
                                                        // item and batch code of the line must match the
                                                        // serial record.
                                                        if (!SNIsExists(fchrSN,
                                                            objNewMdlItem.ItemID, objNewMdlItem.ItemRow["fchrFree1"].ToString(), objNewMdlItem.ItemRow["fchrFree2"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrFree3"].ToString(), objNewMdlItem.ItemRow["fchrFree4"].ToString(), objNewMdlItem.ItemRow["fchrFree5"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrFree6"].ToString(), objNewMdlItem.ItemRow["fchrFree7"].ToString(), objNewMdlItem.ItemRow["fchrFree8"].ToString(),
                                                            objNewMdlItem.ItemRow["fchrFree9"].ToString(), objNewMdlItem.ItemRow["fchrFree10"].ToString(), objNewMdlItem.BatchCode, fdtmProduceDate))
                                                        {
                                                            RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0038, rowNum));
                                                            objDTRows[k]["fchrErrorInfo"] = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0038, rowNum);
                                                            return false;
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // For a return line, finding the serial number in
                                                    // the view at all is a failure.
                                                    if (SNIsExists(fchrSN))
                                                    {
                                                        RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0039, rowNum));
                                                        objDTRows[k]["fchrErrorInfo"] = string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0039, rowNum);
                                                        return false;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                            }
                            else
                            {
                                // Unlike the missing-rows case above, this path returns false even
                                // when InOutVouchCtrlSN_Quantity is off; the message appears only
                                // when it is on and the line is being saved.
                                if (!isNewItem)
                                {
                                    if (SysPara.GetBoolean("InOutVouchCtrlSN_Quantity"))
                                    {
                                        SelecteGuidRow(objNewMdlItem.RowIndex);
                                        MessageBox("保存单据", "BCDJ0009", rowNum.ToString(), objNewMdlItem.ItemName);
                                    }
                                }
                                return isReturn;
                            }
                        }
                    }
                }
                #endregion
                #region 储值卡
                // Stored-card numbers follow the same pattern as serials, using the DTSavingCardNO
                // table.
                if (IsStoredCard)
                {
                    if (this.PresellState == 0
                          || this.PresellState == 3
                        )
                    {
                        if (objNewMdlItem.IsStoredCard)
                        {
                            if (this.DataSet != null)
                            {
                                //储值卡明细表
                                DataTable objDTSavingCardNO = DataSet.Tables["DTSavingCardNO"];
                                DataRow[] objDTRows = null;
                                if (objDTSavingCardNO != null)
                                {
                                    objDTRows = objDTSavingCardNO.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'");
                                }
                                // Missing card rows always fail the line; this is not gated by a
                                // system parameter as it is in the serial case.
                                if (objDTSavingCardNO == null || objDTRows == null || objDTRows.Length == 0)
                                {
                                    if (!isNewItem)
                                    {
                                        SelecteGuidRow(objNewMdlItem.RowIndex);
                                        MessageBox("保存单据", "BCDJ0035", rowNum.ToString(), objNewMdlItem.ItemName);
                                    }
                                    return isReturn;
                                }
                                else
                                {
                                    if (!isNewItem)
                                    {
                                        // A saved line needs exactly as many card numbers as the
                                        // absolute quantity; new lines skip the count.
                                        if (objDTRows.Length != Math.Abs(Tools.GetIntColumnValue(objNewMdlItem.Quantity)))
                                        {
                                            RetailMessageBox.ShowExclamation(string.Format("第【{0}】行商品数量与输入的储值卡号数量不一致！", rowNum));
                                            return false;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                if (!isNewItem)
                                {
                                    SelecteGuidRow(objNewMdlItem.RowIndex);
                                    MessageBox("保存单据", "BCDJ0035", rowNum.ToString(), objNewMdlItem.ItemName);
                                }
                                return isReturn;
                            }
                        }
                    }
                }
                #endregion

                #region 礼券号信息表
                // Electronic gift-token lines skip this section entirely.
                if (IsGiftToken && !objNewMdlItem.IsElecGiftToken)
                {
                    if (this.PresellState == 0
                          || this.PresellState == 3
                        )
                    {
                        // Gift-token lines that are also serial-tracked are left to the serial
                        // section above.
                        if (objNewMdlItem.IsGiftToken && !objNewMdlItem.IsSerialNo)
                        {
                            // Skipped when LargessType is 3 or 4 and the item row's fbitElecGift
                            // flag is set.
                            if (!((objNewMdlItem.LargessType == 3
                                || objNewMdlItem.LargessType == 4
                                ) && Tools.GetBoolColumnValue(objNewMdlItem.ItemRow["fbitElecGift"])))
                            {
                                // Token numbers are required only when the item's fintBackRule
                                // equals 1.
                                if (Tools.GetIntColumnValue(objNewMdlItem.ItemRow["fintBackRule"]) == 1)//检查是否输入了礼券号
                                {
                                    if (this.DataSet != null)
                                    {
                                        DataTable objDTGiftToken = DataSet.Tables["DTGiftTokenNO"];
                                        DataRow[] objDTRows = null;
                                        if (objDTGiftToken != null)
                                        {
                                            objDTRows = objDTGiftToken.Select("fchrReceiptDetailID='" + objNewMdlItem.RetailVouchDetailID + "'");
                                        }
                                        // Same handling as stored cards: no token rows fail the
                                        // line, and a saved line must have as many tokens as its
                                        // absolute quantity.
                                        if (objDTGiftToken == null || objDTRows == null || objDTRows.Length == 0)
                                        {
                                            if (!isNewItem)
                                            {
                                                SelecteGuidRow(objNewMdlItem.RowIndex);
                                                MessageBox("保存单据", "BCDJ0034", rowNum.ToString(), objNewMdlItem.ItemName);
                                            }
                                            return isReturn;
                                        }
                                        else
                                        {
                                            if (!isNewItem)
                                            {
                                                if (objDTRows.Length != Math.Abs(Tools.GetIntColumnValue(objNewMdlItem.Quantity)))
                                                {
                                                    RetailMessageBox.ShowExclamation(string.Format("第【{0}】行商品数量与输入的礼券号数量不一致！", rowNum));
                                                    return false;
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (!isNewItem)
                                        {
                                            SelecteGuidRow(objNewMdlItem.RowIndex);
                                            MessageBox("保存单据", "BCDJ0034", rowNum.ToString(), objNewMdlItem.ItemName);
                                        }
                                        return isReturn;
                                    }
                                }
                            }
                        }
                    }
                }
                #endregion
            }
            // Batch and produce-date checks apply when ProductManageType is 1 and PresellState is
            // not 1, 2, 5 or 6.
            int productType = Tools.GetIntSysPara("ProductManageType");
            if (productType == 1 && //批次管理
                this.PresellState != 1 &&
                this.PresellState != 2 &&
                this.PresellState != 5 &&
                this.PresellState != 6
                )
            {
                if (objNewMdlItem.IsBatch == true)
                {
                    // A batch-managed line with no batch code fails when it is being saved; the
                    // message depends on AutoSpiltByBatch.
                    if (objNewMdlItem.BatchCode.Equals(""))
                    {
                        if (!isNewItem)
                        {
                            SelecteGuidRow(objNewMdlItem.RowIndex);
                            // With AutoSpiltByBatch on, the user sees a warning about insufficient
                            // available quantity instead of the coded message.
                            if (SysPara.GetBoolean("AutoSpiltByBatch"))
                            {
                                RetailMessageBox.ShowWarning(string.Format("在第{0}行商品名称为【{1}】的可用量不足！", rowNum.ToString(), objNewMdlItem.ItemName));
                            }
                            else
                                MessageBox("保存单据", "BCDJ0010", rowNum.ToString(), objNewMdlItem.ItemName);
                            return isReturn;
                        }
                        else
                        {
                            // For a new line an empty batch code is tolerated only when
                            // AutoSpiltByBatch is on; otherwise it fails silently.
                            if (!SysPara.GetBoolean("AutoSpiltByBatch"))
                            {
                                return isReturn;
                            }
                        }
                    }
                }
                else
                {
                    // Only items that are not batch-managed reach the produce-date requirement; a
                    // batch item that has a code skips it.
                    if (objNewMdlItem.IsValidday == true)
                    {
                        if (objNewMdlItem.ProduceDate.Equals(""))
                        {
                            if (!isNewItem)
                            {
                                SelecteGuidRow(objNewMdlItem.RowIndex);
                                MessageBox("保存单据", "BCDJ0022", rowNum.ToString(), objNewMdlItem.ItemName);
                            }
                            return isReturn;
                        }
                    }
                }
            }
            // Checks free items 1 to 10: an item flagged fbitfreeN in IsFreeItem whose fchrfreeN
            // value in FreeItem is empty fails. For example, fbitfree3 true with fchrfree3 ""
            // fails when i is 3.
            for (int i = 1; i <= 10; i++)
            {
                string IsFree = "fbitfree" + i.ToString(), Free = "fchrfree" + i.ToString();
                if (Tools.GetBoolColumnValue(objNewMdlItem.IsFreeItem[IsFree]) == true && objNewMdlItem.FreeItem[Free].ToString().Equals(""))
                {
                    if (!isNewItem)
                    {
                        SelecteGuidRow(objNewMdlItem.RowIndex);
                        MessageBox("保存单据", "BCDJ0011", rowNum.ToString(), objNewMdlItem.ItemName);
                    }
                    return isReturn;
                }
            }
            // User-defined columns are checked only when BackSystem is "U8SCM".
            if (Tools.GetStringSysPara("BackSystem") == "U8SCM")
            {
                string strSql = "";
                // Builds a comma list of quoted names of every column whose name contains "UB" and
                // whose value in this line's row is empty. For example, empty columns A and B give
                // 'A','B'.
                for (int columns = 0; columns < this.Columns.Count; columns++)
                {
                    if (this.Columns[columns].ColumnName.IndexOf("UB") != -1
                            && string.IsNullOrEmpty(this.Rows[objNewMdlItem.RowIndex][columns].ToString()))
                    {
                        if (strSql.Length == 0)
                            strSql = strSql + "'" + this.Columns[columns].ColumnName + "'";
                        else
                            strSql = strSql + ",'" + this.Columns[columns].ColumnName + "'";
                    }
                }
                // Referenced lines, and lines whose PresellState is 3 or 5, skip the
                // user-defined-column check.
                if (!objNewMdlItem.IsReferData && PresellState != 3 && PresellState != 5)
                {
                    if (strSql.Length > 0)
                    {
                        // The collected names go into an IN list; a matching row means one of the
                        // empty columns is defined as used and input-required, so the line fails.
                        strSql = "SELECT 1 FROM RMUserDefBase WITH(NOLOCK) WHERE fbitUsed=1 AND fbitinput=1 AND fchrdicdbname in (" + strSql + ")";
                        DataTable assDT = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strSql);
                        if (assDT != null && assDT.Rows.Count > 0)
                        {
                            if (!isNewItem)
                            {
                                SelecteGuidRow(objNewMdlItem.RowIndex);
                                MessageBox("保存单据", "BCDJ0033", rowNum.ToString(), objNewMdlItem.ItemName);
                            }
                            return false;
                        }
                    }
                }
            }
            // The position ID is required when all of these hold: PresellState is 0, 3 or 4 (or 1
            // with PreRetailPreposition on), IsPosManage is on, the row's ftinItemModel is
            // non-zero, PosMustInputOnVoucherRow is on, and PosID is empty.
            if ((this.PresellState == 3
                || this.PresellState == 4
                || this.PresellState == 0
                || (this.PresellState == 1
                && Tools.GetBoolSysPara("PreRetailPreposition")))
            && Tools.GetBoolSysPara("IsPosManage")
            && (Tools.GetDblColumnValue(Rows[objNewMdlItem.RowIndex]["ftinItemModel"]) != 0)
            && Tools.GetBoolSysPara("PosMustInputOnVoucherRow")
            && String.IsNullOrEmpty(objNewMdlItem.PosID)
            )

            {
                // This failure shows its message even for new lines; it does not select the grid
                // row.
                RetailMessageBox.ShowExclamation(string.Format(UFIDA_Retail_Discount.RES_STR_INFO_0042, rowNum));
                return false;
            }
            // Reached only when every applicable section above has passed.
            return true;
        }

        /// <summary>
        /// 检查序列号表
        /// </summary>
        /// <param name="fchrSN">序列号</param>
        /// <returns>bool</returns>
        private bool SNIsExists(string fchrSN)
        {
            // Returns true if the serial number appears anywhere in viewSerialNoInVouch, whatever
            // item it belongs to; used for return lines.
            bool isReturn = false;
            string sqlStr = "select * from viewSerialNoInVouch where fchrSN = @fchrSN";
            // ExecuteQuery always returns a table; SQL errors are not caught here and propagate to
            // CheckFreeDatas.
            DataTable dataTable = ExecuteQuery(SysPara.ConnectionString, sqlStr, CreateParameter("@fchrSN", fchrSN));
            if (dataTable != null && dataTable.Rows.Count > 0)
            {
                isReturn = true;
            }
            return isReturn;
        }

        /// <summary>
        /// 检查序列号表
        /// </summary>
        private bool SNIsExists(string fchrSN, string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7, string fchrFree8, string fchrFree9, string fchrFree10,
                                    string fchrbatchcode, string fdtmProduceDate)
        {
            // The item ID is always filtered, even when empty; free items and the batch code are
            // filtered only when they are not the empty string.
            bool isReturn = false;
            StringBuilder rSql = new StringBuilder();
            List<SqlParameter> parameters = new List<SqlParameter>();
            // The trailing space lets each AppendFilter call add " and column=@column" directly.
            rSql.Append("select * from viewSerialNoInVouch where fchrSN = @fchrSN ");
            parameters.Add(CreateParameter("@fchrSN", fchrSN));
            AppendFilter(rSql, parameters, "fchrItemID", fchrItemID);
            // A null value is not equal to string.Empty, so it still adds a filter, which
            // CreateParameter turns into an empty-string parameter.
            if (fchrFree1 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree1", fchrFree1);
            if (fchrFree2 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree2", fchrFree2);
            if (fchrFree3 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree3", fchrFree3);
            if (fchrFree4 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree4", fchrFree4);
            if (fchrFree5 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree5", fchrFree5);
            if (fchrFree6 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree6", fchrFree6);
            if (fchrFree7 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree7", fchrFree7);
            if (fchrFree8 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree8", fchrFree8);
            if (fchrFree9 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree9", fchrFree9);
            if (fchrFree10 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree10", fchrFree10);
            if (fchrbatchcode != string.Empty)
                AppendFilter(rSql, parameters, "fchrbatchcode", fchrbatchcode);
            // The produce date takes part only when BackSystem is neither "NC5X" nor "U8SCM".
            if (Tools.GetStringSysPara("BackSystem") != "NC5X"
                && Tools.GetStringSysPara("BackSystem") != "U8SCM")
            {
                // Both sides become eight-digit yyyyMMdd text: SQL style 112 on the column, and
                // ToString("yyyyMMdd") on the parsed line date. Text that Convert.ToDateTime
                // cannot parse throws FormatException.
                if (fdtmProduceDate != string.Empty)
                    rSql.Append(string.Format(" and ISNULL(CONVERT(nvarchar(50),fdtmProduceDate,112),'')='{0}' ", Convert.ToDateTime(fdtmProduceDate).ToString("yyyyMMdd")));
                else
                    if (fdtmProduceDate == null || fdtmProduceDate == string.Empty)
                        rSql.Append(" and fdtmProduceDate is null");
            }

            DataTable dataTable = ExecuteQuery(SysPara.ConnectionString, rSql.ToString(), parameters.ToArray());
            if (dataTable != null && dataTable.Rows.Count > 0)
            {
                isReturn = true;
            }
            return isReturn;
        }

        /// <summary>
        ///  检查序列号表
        /// </summary>
        /// <param name="fchrSN">序列号</param>
        /// <param name="fchrPosID">终端号码</param>
        /// <param name="fchrItemID">商品名称</param>
        /// <param name="fchrFree1">商品自由项1</param>
        /// <param name="fchrFree2">商品自由项2</param>
        /// <param name="fchrFree3">商品自由项3</param>
        /// <param name="fchrFree4">商品自由项4</param>
        /// <param name="fchrFree5">商品自由项5</param>
        /// <param name="fchrFree6">商品自由项6</param>
        /// <param name="fchrFree7">商品自由项7</param>
        /// <param name="fchrFree8">商品自由项8</param>
        /// <param name="fchrFree9">商品自由项9</param>
        /// <param name="fchrFree10">商品自由项10</param>
        /// <param name="fchrbatchcode">商品批号</param>
        /// <param name="fdtmProduceDate">生产日期</param>
        private bool SNIsExistsByPosID(string fchrSN, string fchrPosID, string fchrItemID, string fchrFree1, string fchrFree2, string fchrFree3, string fchrFree4, string fchrFree5, string fchrFree6, string fchrFree7, string fchrFree8, string fchrFree9, string fchrFree10,
                    string fchrbatchcode, string fdtmProduceDate)
        {
            // Loads the item's attribute flags once, so that only the attributes the item actually
            // uses are added to the query.
            bool isReturn = false;
            DataRow row = GetItemBitFree(fchrItemID);
            StringBuilder rSql = new StringBuilder();
            List<SqlParameter> parameters = new List<SqlParameter>();
            // @fchrSN is added before the SELECT text is chosen, because both branches below
            // reference it.
            parameters.Add(CreateParameter("@fchrSN", fchrSN));
            // A non-empty position ID must match exactly; an empty one means only serial records
            // with a null fchrPosID qualify.
            if (fchrPosID != string.Empty)
            {
                rSql.Append("select * from viewSerialNoInVouch where fchrSN = @fchrSN ");
                AppendFilter(rSql, parameters, "fchrPosID", fchrPosID);
            }
            else
                rSql.Append("select * from viewSerialNoInVouch where fchrSN = @fchrSN and fchrPosID is null ");
            // Unlike the other overload, the item ID is filtered only when it is non-empty.
            if (fchrItemID != string.Empty)
                AppendFilter(rSql, parameters, "fchrItemID", fchrItemID);
            // If GetItemBitFree returned null, every CheckItemBitFree call returns false, so only
            // the serial, position and item-ID filters apply.
            if (CheckItemBitFree(row, "fbitfree1") && fchrFree1 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree1", fchrFree1);
            if (CheckItemBitFree(row, "fbitfree2") && fchrFree2 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree2", fchrFree2);
            if (CheckItemBitFree(row, "fbitfree3") && fchrFree3 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree3", fchrFree3);
            if (CheckItemBitFree(row, "fbitfree4") && fchrFree4 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree4", fchrFree4);
            if (CheckItemBitFree(row, "fbitfree5") && fchrFree5 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree5", fchrFree5);
            if (CheckItemBitFree(row, "fbitfree6") && fchrFree6 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree6", fchrFree6);
            if (CheckItemBitFree(row, "fbitfree7") && fchrFree7 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree7", fchrFree7);
            if (CheckItemBitFree(row, "fbitfree8") && fchrFree8 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree8", fchrFree8);
            if (CheckItemBitFree(row, "fbitfree9") && fchrFree9 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree9", fchrFree9);
            if (CheckItemBitFree(row, "fbitfree10") && fchrFree10 != string.Empty)
                AppendFilter(rSql, parameters, "fchrfree10", fchrFree10);
            // The batch code is filtered only when the item has fbitBatch set and the code is
            // non-empty.
            if (CheckItemBitFree(row, "fbitBatch") && fchrbatchcode != string.Empty)
                AppendFilter(rSql, parameters, "fchrbatchcode", fchrbatchcode);
            // The produce date takes part only for back systems other than "NC5X" and "U8SCM", and
            // only when the item has fbitValidDay set.
            if (Tools.GetStringSysPara("BackSystem") != "NC5X"
                && Tools.GetStringSysPara("BackSystem") != "U8SCM"
                && CheckItemBitFree(row, "fbitValidDay"))
            {
                if (fdtmProduceDate != string.Empty)
                    rSql.Append(string.Format(" and ISNULL(CONVERT(nvarchar(50),fdtmProduceDate,112),'')='{0}' ", Convert.ToDateTime(fdtmProduceDate).ToString("yyyyMMdd")));
                else
                    rSql.Append(" and fdtmProduceDate is null ");
            }
            DataTable dataTable = ExecuteQuery(SysPara.ConnectionString, rSql.ToString(), parameters.ToArray());
            if (dataTable != null && dataTable.Rows.Count > 0)
            {
                isReturn = true;
            }
            return isReturn;
        }

        /// <summary>
        /// 获取商品自由项状态
        /// </summary>
        /// <param name="strItemID">商品ID</param>
        /// <returns>商品自由项状态信息</returns>
        private DataRow GetItemBitFree(string strItemID)
        {
            // Reads the item's batch, valid-day and ten free-item flags through the "SysConn"
            // connection parameter, not SysPara.ConnectionString as the serial queries use.
            string SelectCommHead = string.Empty;
            try
            {
                SelectCommHead = "select fbitBatch,fbitValidDay,fbitfree1,fbitfree2,fbitfree3,fbitfree4,fbitfree5,fbitfree6,fbitfree7,fbitfree8,fbitfree9,fbitfree10  from Item WHERE fchrItemID=@fchrItemID";
                DataTable tempDataTable = ExecuteQuery(SysPara.GetSysPara("SysConn").ToString(), SelectCommHead, CreateParameter("@fchrItemID", strItemID));
                // Returns the first matching row; returns null when the item is not found or a
                // SqlException occurs; other exceptions propagate.
                if (tempDataTable.Rows.Count > 0)
                    return tempDataTable.Rows[0];
            }
            catch (SqlException)
            {

            }
            return null;
        }

        /// <summary>
        /// 检查商品批号、生产日期、自由项的使用情况
        /// </summary>
        /// <param name="strItemID">商品ID</param>
        /// <param name="strFreeName">批号、生产日期、自由项</param>
        /// <returns></returns>
        public bool CheckItemBitFree(string strItemID, string strFreeName)
        {

            // strFreeName is placed into the SELECT text as a column expression, so it must name a
            // column of Item; only the item ID is passed as a parameter.
            string SelectCommHead = "";
            int tempInt = 0;
            string connectionString = SysPara.GetSysPara("SysConn").ToString();
            try
            {
                SelectCommHead = String.Format("Select {0} AS Free FROM Item WHERE fchrItemID=@fchrItemID", strFreeName);
                DataTable freeTable = ExecuteQuery(connectionString, SelectCommHead, CreateParameter("@fchrItemID", strItemID));
                // A missing item gives null and therefore false; a SqlException, such as an
                // unknown column name, also gives false.
                object tempValue = freeTable.Rows.Count > 0 ? freeTable.Rows[0][0] : null;
                if (tempValue != null)
                {
                    // Any non-zero integer means the attribute is in use: a stored 1 gives true
                    // and 0 gives false.
                    tempInt = Tools.GetIntColumnValue(tempValue);
                }
                else
                {
                    tempInt = 0;
                }
                if (tempInt == 0)
                    return false;
                else
                    return true;
            }
            catch (SqlException)
            {
                return false;
            }
        }

        /// <summary>
        /// 检查商品批号、生产日期、自由项的使用情况
        /// </summary>
        /// <param name="row">商品项</param>
        /// <param name="strFreeName">批号、生产日期、自由项</param>
        private bool CheckItemBitFree(DataRow row, string strFreeName)
        {
            // Reads the flag from a row that GetItemBitFree has already loaded, so there is no
            // database call per attribute.
            int tempInt = 0;
            try
            {
                if (row != null)
                {
                    // A null row gives false, and so does any exception, such as a column name the
                    // row does not have.
                    tempInt = Tools.GetIntColumnValue(row[strFreeName]);
                }
                else
                {
                    tempInt = 0;
                }
                if (tempInt == 0)
                    return false;
                else
                    return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// 创建查询参数
        /// </summary>
        private static SqlParameter CreateParameter(string parameterName, string value)
        {
            // Turns a null value into an empty string, so every parameter is sent with a string
            // value.
            return new SqlParameter(parameterName, value ?? string.Empty);
        }

        /// <summary>
        /// 追加等值查询条件
        /// </summary>
        private static void AppendFilter(StringBuilder sql, List<SqlParameter> parameters, string columnName, string value)
        {
            // Names the parameter after the column: "fchrfree3" appends " and fchrfree3=@fchrfree3
            // ". Each column can be appended only once per query, or the parameter names clash.
            string parameterName = "@" + columnName;
            sql.Append(string.Format(" and {0}={1} ", columnName, parameterName));
            parameters.Add(CreateParameter(parameterName, value));
        }

        /// <summary>
        /// 执行带参数的查询
        /// </summary>
        private static DataTable ExecuteQuery(string connectionString, string sql, params SqlParameter[] parameters)
        {
            // SqlDataAdapter.Fill opens and closes the connection itself, and the using blocks
            // dispose the connection, command and adapter. The result is an empty table when no
            // rows match; exceptions propagate.
            DataTable table = new DataTable();
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            using (SqlDataAdapter adapter = new SqlDataAdapter(command))
            {
                command.Parameters.AddRange(parameters);
                adapter.Fill(table);
            }
            return table;
        }

        /// <summary>
        /// Does nothing when there is no objItemGridView; otherwise index must be a valid grid row.
        /// </summary>
        public void SelecteGuidRow(int index)
        {
            if (objItemGridView != null)
            {
                objItemGridView.Rows[index].Selected = true;
                // Moves the current cell to the first selected row and keeps the current column,
                // so the grid scrolls to the failing line; this needs CurrentCell to be set.
                objItemGridView.CurrentCell = objItemGridView.SelectedRows[0].Cells[objItemGridView.CurrentCell.ColumnIndex];
            }
        }

        /// <summary>
        ///  检查商品免费明细数据是否满足条件
        /// </summary>
        public bool CheckFreeSuccee(bool isNewItem, ref int index)
        {
            // Starts false, so an empty table returns false and leaves index unchanged.
            bool isReturn = false;
            ModelItem objMdlItem;

            for (int i = 0; i < this.Count; i++)
            {
                objMdlItem = this[i];
                // Stops at the first failing line and reports its position through index; earlier
                // lines have passed.
                isReturn = CheckFreeDatas(objMdlItem, isNewItem);
                if (!isReturn)
                {
                    index = i;
                    break;
                }
            }
            return isReturn;
        }

        public bool CheckPromotionGroupFreeSuccee()
        {
            // Starts true, so a table with no promotion-group lines passes.
            bool isReturn = true;
            ModelItem objMdlItem;

            for (int i = 0; i < this.Count; i++)
            {
                objMdlItem = this[i];
                if (!objMdlItem.PromotionGroupId.Equals(""))
                {
                    // Checks only lines in a promotion group, always as saved lines (isNewItem
                    // false), so failures show messages and select rows.
                    isReturn = CheckFreeDatas(objMdlItem, false);
                    if (!isReturn)
                        break;
                }
            }
            return isReturn;
        }
        public bool IsItemExist
        {
            get
            {
                // This getter has UI side effects: on failure it selects the row and shows a
                // message.
                string rowNo = "";
                bool isReturn = true;
                ModelItem mdItem = null;
                for (int i = 0; i < Count; i++)
                {
                    mdItem = this[i];
                    // Only positive-quantity lines are checked; DiscountData.IsExistItem fills
                    // rowNo with the detail text for the message.
                    if (mdItem.Quantity > 0)
                    {
                        isReturn = DiscountData.IsExistItem(mdItem, ref rowNo);
                        if (!isReturn)
                        {
                            SelecteGuidRow(i);
                            // Prefixes the 1-based row number to the text from IsExistItem, for
                            // example "第2行…" for the second line.
                            rowNo = string.Format("第{0}行{1}", i + 1, rowNo);
                            MessageBox("保存单据", "BCDJ0003", rowNo);
                            isReturn = false;
                            return isReturn;
                        }
                    }
                    // Cleared after each line so that text from one line does not carry into the
                    // next.
                    rowNo = "";
                }
                return isReturn;
            }
        }
        /// <summary>
        /// 删除活动组
        /// </summary>
        public bool DeletePromotionGroup(string strPromotionGroup)
        {
            // An empty group ID returns false; any other ID returns true, even if no row matched.
            if (strPromotionGroup.Equals(""))
                return false;
            // Iterates a snapshot, so Delete calls on the live table, keyed by the GUID column, do
            // not disturb the rows being scanned.
            DataTable rDataTable = this.Copy();

            for (int i = 0; i < rDataTable.Rows.Count; i++)
            {
                if (rDataTable.Rows[i]["fchrPromotionID"].ToString().Equals(strPromotionGroup))
                {
                    this.Delete(rDataTable.Rows[i]["GUID"].ToString());
                }
            }

            return true;
        }
        /// <summary>
        /// 删除活动组
        /// </summary>
        public bool DeletePromotionGroup(string strPromotionGroup, int index)
        {
            // Deletes only the contiguous run of rows around index that belongs to the group,
            // bounded by rows flagged fbitEndPromotion. Example: groups X,G,G,G(end),G at rows 0-4
            // with index 2 delete rows 1-3.
            if (strPromotionGroup.Equals(""))
                return false;

            DataTable rDataTable = this.Copy();
            ArrayList rKey = new ArrayList();
            string strKey = "";
            Boolean isEndPromotion = false;

            // Walks forward from index, collecting group rows up to and including the first
            // end-of-group row.
            for (int i = index; i < rDataTable.Rows.Count; i++)//从index开始删除
            {
                strKey = rDataTable.Rows[i]["fchrPromotionID"].ToString();
                isEndPromotion = Tools.GetBoolColumnValue(rDataTable.Rows[i]["fbitEndPromotion"]);
                if (strKey.Equals(strPromotionGroup) && !isEndPromotion)
                {
                    rKey.Add(rDataTable.Rows[i]["GUID"].ToString());
                }
                if (strKey.Equals(strPromotionGroup))
                {
                    if (isEndPromotion)
                    {
                        rKey.Add(rDataTable.Rows[i]["GUID"].ToString());
                        break;
                    }
                }

                // Stops at the first row of another group; a row at index that is not in the group
                // stops the walk at once.
                if (!strKey.Equals(strPromotionGroup))
                {
                    break;
                }
            }

            // Walks backward, collecting earlier rows of the same run; the row at index was
            // already handled by the forward walk.
            for (int i = index; i >= 0; i--)//从index开始删除
            {
                strKey = rDataTable.Rows[i]["fchrPromotionID"].ToString();
                isEndPromotion = Tools.GetBoolColumnValue(rDataTable.Rows[i]["fbitEndPromotion"]);
                if (strKey.Equals(strPromotionGroup) && !isEndPromotion && i != index)
                {
                    rKey.Add(rDataTable.Rows[i]["GUID"].ToString());
                }

                // Stops before an earlier end-of-group row, which belongs to a previous run of the
                // same group, or at a row of another group.
                if (i != index && (strKey.Equals(strPromotionGroup) && isEndPromotion == true || !strKey.Equals(strPromotionGroup)))
                {
                    break;
                }

            }
            // Deletes only after both walks have finished, so the snapshot positions stay
            // consistent while GUIDs are collected.
            for (int i = 0; i < rKey.Count; i++)
            {
                this.Delete(rKey[i].ToString());
            }
            return true;
        }

        /// <summary>
        /// 是否存在销售明细实现金额<0
        /// </summary>
        public bool IsExistNegativeFactSellMoney
        {
            get
            {
                // True as soon as any row's flotMoney is below zero; zero amounts do not count.
                Boolean isReturn = false;
                for (int i = 0; i < Count; i++)
                {
                    if (Tools.GetDblColumnValue(Rows[i]["flotMoney"]) < 0)
                    {
                        isReturn = true;
                        break;
                    }
                }
                return isReturn;
            }
        }
        /// <summary>
        /// 商品明细第RowNum商品的即时库存
        /// </summary>
        /// <param name="RowNum">商品明细行号</param>
        /// <returns></returns>
        public double RowsStocks(int RowNum)
        {
            // Receive DiscountData.RowsStocks's quantity outputs, which this method discards; only
            // the returned stock figure is passed back.
            double SaleQuantity = 0;
            double Quantity = 0;

            // A RowNum equal to Count, one past the last line, returns 0 instead of reading a row;
            // negative or larger values throw from the Rows indexer.
            if (RowNum.Equals(Count))
                return 0;

            string rowNo = "";
            DataRow row = Rows[RowNum];
            // Passes false as the last argument, whereas CheckItemStocks passes true to the same
            // method.
            return DiscountData.RowsStocks
               (row, ref SaleQuantity, ref Quantity, ref rowNo, false);
        }

        public bool IsRepairBill
        {
            get { return isRepairBill; }
            set { this.isRepairBill = value; }
        }

        /// <summary>
        /// 单据日期
        /// </summary>
        public DateTime RepairBillDate
        {
            get
            {
                // When the voucher is not a repair bill, every read replaces the stored date with
                // Tools.CreateBillDate(); a set value lasts only while IsRepairBill is true.
                if (!isRepairBill)
                {
                    this.repairBillDate = Tools.CreateBillDate();
                }
                return this.repairBillDate;
            }
            set
            {
                this.repairBillDate = value;
            }
        }

        public bool CheckItemStocks
        {
            get
            {
                // Presell states 1, 2, 5 and 6 skip stock checking and pass.
                if (fintPresellState != 1
                    && fintPresellState != 2
                    && fintPresellState != 5
                    && fintPresellState != 6)
                {
                    // When IsCheckItemStocks is true, this returns true without checking any line.
                    if (Tools.GetBoolSysPara("IsCheckItemStocks"))
                    {
                        return true;
                    }
                    double StockQuantity = 0;
                    double Quantity = 0;
                    double SaleQuantity = 0;
                    string rowNo = "";

                    for (int i = 0; i < Count; i++)
                    {
                        // Checks only lines whose ftinItemModel is non-zero and not 2 and whose
                        // quantity is positive; per the inline comment, 2 marks a bundle main
                        // item.
                        if (Tools.GetDblColumnValue(Rows[i]["ftinItemModel"]) != 0 && !(Tools.GetDblColumnValue(Rows[i]["flotquantity"]) <= 0) && Tools.GetDblColumnValue(Rows[i]["ftinItemModel"]) != 2)  //如果是捆绑组主件不判断是否库存
                        {
                            // Instant-sale lines are skipped when IsInstantSaleCheckStocks is on.
                            if (!(Tools.GetBoolColumnValue(Rows[i]["fbitInstantSale"])
                                && Tools.GetBoolSysPara("IsInstantSaleCheckStocks")))
                            {
                                // DiscountData.RowsStocks returns the stock figure and fills
                                // SaleQuantity and rowNo; the line fails when SaleQuantity is
                                // greater than the stock. For example, 5 sold against 4 in stock
                                // fails.
                                StockQuantity = DiscountData.RowsStocks(Rows[i], ref SaleQuantity, ref Quantity, ref rowNo, true);
                                if (SaleQuantity > StockQuantity)
                                {
                                    this.SelecteGuidRow(i);
                                    // Prefixes the 1-based row number to the detail text, as
                                    // IsItemExist does.
                                    rowNo = String.Format("第{0}行{1}", i + 1, rowNo);
                                    MessageBox("保存单据", "BCDJ0003", rowNo);
                                    return false;
                                }
                                rowNo = "";
                            }
                        }
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// 销售单预售状态
        /// </summary>
        public int PresellState
        {
            // Backs fintPresellState, which CheckFreeDatas and CheckItemStocks compare against
            // fixed state numbers to decide which checks run.
            get
            {
                return fintPresellState;
            }
            set
            {
                this.fintPresellState = value;
            }
        }

        /// <summary>
        /// 发货时间
        /// </summary>
        public string PlanShipmentDate
        {
            get
            {
                return fdtmPlanShipmentDate;
            }
            set
            {
                this.fdtmPlanShipmentDate = value;
            }
        }

        /// <summary>
        /// 备注
        /// </summary>
        public string Memo
        {
            get
            {
                return fchrMemo;
            }
            set
            {
                this.fchrMemo = value;
            }
        }

        /// <summary>
        /// 预订订单ID
        /// </summary>
        public string PresellBillID
        {
            get
            {
                return fchrPresellBillID;
            }
            set
            {
                this.fchrPresellBillID = value;
            }
        }


        /// <summary>
        /// 已付预定款
        /// </summary>
        public double PreselMoney
        {
            get
            {
                return flotPreselMoney;
            }
            set
            {
                this.flotPreselMoney = value;
            }
        }

        /// <summary>
        /// 预售单号
        /// </summary>
        public string PresellCode
        {
            get
            {
                return fchrPresellCode;
            }
            set
            {
                this.fchrPresellCode = value;
            }
        }

        /// <summary>
        /// 礼券参与会员折扣
        /// </summary>
        public int IsGiftTokenVIPDiscount
        {
            // Stored as an int rather than a bool, so callers compare it as a number.
            get
            {
                return isGiftTokenVIPDiscount;
            }
            set
            {
                this.isGiftTokenVIPDiscount = value;
            }
        }

        ///<summary>
        /// 储值卡参与会员折扣
        /// </summary>
        public int IsCardVIPDiscount
        {
            get
            {
                return isCardVIPDiscount;
            }
            set
            {
                this.isCardVIPDiscount = value;
            }
        }

        /// <summary>
        /// 判断是否存在礼券类商品
        /// </summary>
        public bool IsExistGiftTokeyItem
        {
            get
            {
                // True as soon as any row's fbitIsGiftToken flag is set; an exception, such as a
                // missing column, is logged, and the result found so far is returned.
                bool isExist = false;
                try
                {
                    for (int i = 0; i < Count; i++)
                    {
                        isExist = Tools.GetBoolColumnValue(Rows[i]["fbitIsGiftToken"]);
                        if (isExist)
                            break;
                    }
                    return isExist;
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);

                }
                return isExist;
            }

        }

        /// <summary>
        /// 判断是否存在储值卡类商品
        /// </summary>
        public bool IsExistCardCordItem
        {
            get
            {
                // Same scan as IsExistGiftTokeyItem, using the fbitIsStoredCard column; errors are
                // logged and the result found so far is returned.
                bool isExist = false;
                try
                {
                    for (int i = 0; i < Count; i++)
                    {
                        if (Rows[i]["fbitIsStoredCard"] != null)
                        {
                            isExist = Tools.GetBoolColumnValue(Rows[i]["fbitIsStoredCard"]);
                            if (isExist)
                                break;
                        }
                    }
                    return isExist;
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);

                }
                return isExist;
            }

        }


        /// <summary>
        /// 是否引用出来的数据
        /// </summary>
        public bool HasReferData
        {
            get
            {
                // Always returns false.
                bool isRef = false;
                return isRef;
            }
        }
        /// <summary>
        /// Static, so the value is shared by every ItemData instance rather than kept per voucher.
        /// </summary>
        public static string RetailVouchID
        {
            get { return retailVouchID; }
            set { retailVouchID = value; }
        }

        /// <summary>
        /// Static like RetailVouchID, so a change is seen by every instance.
        /// </summary>
        public static ReturnType CurReturnType
        {
            get { return curReturnType; }
            set { curReturnType = value; }
        }

        /// <summary>
        /// 发货门店全称
        /// </summary>
        public string ShipementStoreDefineID
        {
            // Backed by strStoreDefineID.
            get
            {
                return strStoreDefineID;
            }
            set
            {
                strStoreDefineID = value;
            }
        }

        /// <summary>
        /// 发货门店代码
        /// </summary>
        public string StoreCode
        {
            // Backed by strStoreCode.
            get
            {
                return strStoreCode;
            }
            set
            {
                strStoreCode = value;
            }
        }
    }
}
