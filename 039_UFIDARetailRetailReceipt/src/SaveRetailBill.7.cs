/*
 * Carries out the steps around saving a retail bill inside a transaction supplied by the caller.
 * It writes the head and detail rows from the Save_RetailVouch.xml template and moves return lines
 * into a separate return bill. It also replaces placeholder codes with numbers from the numbering
 * rule, runs the template's after-save commands, posts VIP points, and prints or confirms the
 * result. The transactional methods usually report failure by returning false and setting the ref
 * flag IsSubsequent. They pass sale and return bill identities from step to step through the
 * MDLSellBill pairs fchrRetailVouchID/fchrCode and fchrBreakRetailVouchID/fchrBreakCode. A split
 * return bill gets the placeholder "TH", which NewReceiptNo recognizes, so ReciptNo can later
 * replace it with a real number.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售单保存后的打印与提示；按 DataSource 模板直接保存零售单时的拆单、单号、保存后处理和积分。
    /// </summary>
    public partial class SaveRetailBill
    {
        /// <summary>
        /// 保存后打印零售单（保存开关由 RetailVouchPrintAfterSave / GatheringVouchPrintAfterSave 决定）
        /// </summary>
        private void PrintBill(FormPay objFormPay, MDLSellBill objSellBill, ref ModelPrint objMdlPrint)
        {
            // The caller may pass no print model. A new one is created here and handed back
            // through the ref parameter with the last-receipt fields filled in.
            if (objMdlPrint == null)
            {
                objMdlPrint = new ModelPrint();
            }
            // Both the sale pair and the return pair are copied, so whichever pair the save filled
            // in reaches the print step. A pair that was never set is copied as it stands.
            objMdlPrint.LastReceiptId = objSellBill.fchrRetailVouchID;
            objMdlPrint.LastReceiptNo = objSellBill.fchrCode;
            objMdlPrint.LastBackReceiptId = objSellBill.fchrBreakRetailVouchID;
            objMdlPrint.LastBackReceiptNo = objSellBill.fchrBreakCode;
            objMdlPrint.BillDate = objSellBill.BillDate;
            objMdlPrint.CanPrintLastReceipt = true;
            objMdlPrint.IsPrint = true;
            // Print errors are logged and swallowed, so a failed print never turns an already
            // saved bill into a failed save.
            try
            {
                new RetailBillEvents().CallPrintRetail(objMdlPrint, true);
            }
            catch (Exception ex)
            {
                Logger.WriteLine("[SaveRetailBill][PrintBill]" + ex);
            }
        }

        /// <summary>
        /// 收银台收款（零售单未收款）时保存后打印零售单
        /// </summary>
        private void PrintBill2(FormPay objFormPay, MDLSellBill objSellBill, ref ModelPrint objMdlPrint)
        {
            // Delegates entirely, so any change to PrintBill's flags also changes this path.
            PrintBill(objFormPay, objSellBill, ref objMdlPrint);
        }

        /// <summary>
        /// 变更提货券号的单据不打印，提示操作员单据已保存
        /// </summary>
        private void MessageDisplay(MDLSellBill objSellBill)
        {
            // A whole-return bill keeps its identity in the break fields (see
            // SaveRetailReceiptData), so its code is read from fchrBreakCode.
            string code = objSellBill.IsAllBackItem ? objSellBill.fchrBreakCode : objSellBill.fchrCode;
            RetailMessageBox.ShowInformation(string.Format("提货券号变更成功，单据号：{0}", code));
        }

        /// <summary>
        /// 在事务中按 Save_RetailVouch.xml 保存零售单表头与表体
        /// </summary>
        private bool SaveRetailReceiptData(IDbTransaction ITransaction, DataTable objMainData, ItemData objDetailData, MDLSellBill objMDLSellBill, int saveType, ref bool IsSubsequent)
        {
            // This ID is only a starting value. ExecRetailVouch takes it by ref, and the value it
            // leaves is what the detail rows and the bill model receive.
            string fchrRetailVouchID = objMainData.Rows[0]["fchrRetailVouchID"].ToString();
            string fchrCode = "";
            string dataXMLPath = SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_RetailVouch.xml";
            XmlDocument xmlDoc = Tools.LoadXml(dataXMLPath, true);
            // The code has to exist before ExecRetailVouch runs, because ExecRetailVouch receives
            // it together with the head row.
            CreateBillCode(objDetailData, ref fchrCode);

            bool retVal = ExecRetailVouch(ITransaction, objMainData.Rows[0], xmlDoc.DocumentElement.SelectSingleNode("Head"), ref fchrRetailVouchID, fchrCode, saveType);
            if (!retVal)
            {
                // Each failed write sets IsSubsequent and stops at once, leaving the transaction
                // to the caller.
                IsSubsequent = true;
                return false;
            }
            retVal = CommonOperator.ExecRetailVouchDetail(ITransaction, objDetailData, xmlDoc.DocumentElement.SelectSingleNode("Detail"), fchrRetailVouchID, saveType, false);
            if (!retVal)
            {
                IsSubsequent = true;
                return false;
            }
            // A bill made only of returned items is recorded in the break fields. Printing, code
            // replacement and VIP points all read those fields as well as the sale fields, so they
            // pick it up there.
            if (objMDLSellBill.IsAllBackItem)
            {
                objMDLSellBill.fchrBreakRetailVouchID = fchrRetailVouchID;
                objMDLSellBill.fchrBreakCode = fchrCode;
            }
            else
            {
                objMDLSellBill.fchrRetailVouchID = fchrRetailVouchID;
                objMDLSellBill.fchrCode = fchrCode;
            }
            // The presell update decides the overall result, so a bill whose head and detail were
            // written can still report failure here.
            return UpdateRetailVouchForPresell(ITransaction, objMDLSellBill, ref IsSubsequent);
        }

        /// <summary>
        /// 同时有销售和退货商品的单据：退货行移到一张新的退货单（表头相同，fbitNegative=1）
        /// </summary>
        private bool SplitRetailVouchBill(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            // Any exception sets IsSubsequent. A missing head row returns false without setting
            // it.
            try
            {
                DataTable main = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text,
                    "SELECT * FROM RetailVouch WHERE fchrRetailVouchID=@id", new SqlParameter("@id", objMDLSellBill.fchrRetailVouchID)).Tables[0];
                if (main.Rows.Count == 0)
                {
                    return false;
                }
                // The copied head row is changed only in memory, and the stored head is left
                // untouched. The copy is inserted as a new return bill with a fresh GUID, the
                // placeholder code and fbitNegative 1.
                string breakID = Guid.NewGuid().ToString();
                DataRow row = main.Rows[0];
                row["fchrRetailVouchID"] = breakID;
                row["fchrCode"] = "TH";
                row["fbitNegative"] = 1;
                StringBuilder fields = new StringBuilder();
                StringBuilder values = new StringBuilder();
                SqlParameter[] parameters = new SqlParameter[main.Columns.Count];
                // Every head column, including the changed key, code and flag, is inserted by name
                // with positional parameters. For example, columns A and B give INSERT INTO
                // RetailVouch([A],[B]) VALUES(@p0,@p1).
                for (int i = 0; i < main.Columns.Count; i++)
                {
                    fields.AppendFormat("{0}[{1}]", i == 0 ? "" : ",", main.Columns[i].ColumnName);
                    values.AppendFormat("{0}@p{1}", i == 0 ? "" : ",", i);
                    parameters[i] = new SqlParameter("@p" + i, row[i]);
                }
                SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text,
                    "INSERT INTO RetailVouch(" + fields + ") VALUES(" + values + ")", parameters);
                // Only lines with negative quantity move to the new bill. Zero and positive lines
                // stay on the sale bill.
                SqlAccess.ExecuteNonQuery(ITransaction, CommandType.Text,
                    "UPDATE RetailVouchDetail SET fchrRetailVouchID=@breakID WHERE fchrRetailVouchID=@id AND flotQuantity<0",
                    new SqlParameter("@breakID", breakID), new SqlParameter("@id", objMDLSellBill.fchrRetailVouchID));
                // The model now carries both bills, so ReciptNo and VIPPoint also process the
                // return bill.
                objMDLSellBill.fchrBreakRetailVouchID = breakID;
                objMDLSellBill.fchrBreakCode = "TH";
                return true;
            }
            catch (Exception ex)
            {
                IsSubsequent = true;
                Logger.WriteLine("[SaveRetailBill][SplitRetailVouchBill]" + ex);
                return false;
            }
        }

        /// <summary>
        /// 把单号占位（LS、LSD、TH、SK、SKD、TK）换成按单号规则生成的单号
        /// </summary>
        private bool ReciptNo(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            try
            {
                // The three codes go through NewReceiptNo independently. A code that is not a
                // placeholder, or whose ID is empty, comes back unchanged, so a bill with no
                // return or gathering part keeps those fields as they are.
                objMDLSellBill.fchrCode = NewReceiptNo(ITransaction, "RetailVouch", "fchrRetailVouchID", objMDLSellBill.fchrRetailVouchID, objMDLSellBill.fchrCode, objMDLSellBill.BillDate);
                objMDLSellBill.fchrBreakCode = NewReceiptNo(ITransaction, "RetailVouch", "fchrRetailVouchID", objMDLSellBill.fchrBreakRetailVouchID, objMDLSellBill.fchrBreakCode, objMDLSellBill.BillDate);
                objMDLSellBill.fchrGathCode = NewReceiptNo(ITransaction, "GatheringVouch", "fchrGatheringVouchID", objMDLSellBill.fchrGatheringVouchID, objMDLSellBill.fchrGathCode, objMDLSellBill.BillDate);
                return true;
            }
            catch (Exception ex)
            {
                IsSubsequent = true;
                Logger.WriteLine("[SaveRetailBill][ReciptNo]" + ex);
                return false;
            }
        }

        private static string NewReceiptNo(IDbTransaction transaction, string table, string keyField, string id, string code, DateTime billDate)
        {
            // Only the six placeholders are mapped to a receipt type for the numbering rule. For
            // example, "TH" selects 退货单, while any other code, such as one already numbered, is
            // returned as it stands.
            string receiptType;
            switch (code)
            {
                case "LS": receiptType = "零售单"; break;
                case "LSD": receiptType = "跨店预订零售单"; break;
                case "TH": receiptType = "退货单"; break;
                case "SK": receiptType = "收款单"; break;
                case "SKD": receiptType = "跨店预订收款单"; break;
                case "TK": receiptType = "退款单"; break;
                default: return code;
            }
            // An empty ID means that bill does not exist, so no number is drawn and the
            // placeholder is returned.
            if (string.IsNullOrEmpty(id))
            {
                return code;
            }
            string error = "";
            string newCode = ReceiptNoRule.SetNewReceiptNoWithTran(transaction, receiptType, billDate, ref error);
            // A rule error becomes an exception, so ReciptNo's catch logs it and sets
            // IsSubsequent, and no number is written.
            if (error.Length > 0)
            {
                throw new ApplicationException(error);
            }
            // Table and key names come from the callers' literal arguments. The new code is
            // written at once so the stored row matches the model.
            SqlAccess.ExecuteNonQuery(transaction, CommandType.Text,
                "UPDATE " + table + " SET fchrCode=@code WHERE " + keyField + "=@id",
                new SqlParameter("@code", newCode), new SqlParameter("@id", id));
            return newCode;
        }

        /// <summary>
        /// 保存后处理：执行 Save_RetailVouch.xml 的 AfterSave/Execute（储值卡、会员积分的回写）；
        /// sFilter 记下已处理过的单据，同一单据不重复执行
        /// </summary>
        private bool AfterSaveExec(IDbTransaction ITransaction, ref string sFilter, string fchrRetailVouchID, ref bool IsSubsequent)
        {
            // sFilter is a comma-separated list of quoted IDs, and the quotes make the check match
            // whole IDs. For example, after bills A and B it reads 'A','B', and a third call for A
            // returns true immediately.
            if (sFilter.Contains("'" + fchrRetailVouchID + "'"))
            {
                return true;
            }
            XmlDocument xmlDoc = Tools.LoadXml(SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_RetailVouch.xml", true);
            string errDesc = "";
            foreach (XmlNode node in xmlDoc.DocumentElement.SelectNodes("AfterSave/Execute"))
            {
                // The first failing command stops the loop. The ID is then not recorded, so a
                // later call for the same bill runs every command again.
                if (!ExecuteAfterSave(ITransaction, (XmlElement)node, fchrRetailVouchID, ref errDesc))
                {
                    IsSubsequent = true;
                    Logger.WriteLine("[SaveRetailBill][AfterSaveExec]" + errDesc);
                    return false;
                }
            }
            // The ID is recorded only after every command succeeded.
            sFilter += (sFilter.Length == 0 ? "" : ",") + "'" + fchrRetailVouchID + "'";
            return true;
        }

        /// <summary>
        /// 写回会员积分（零售单与拆出的退货单）
        /// </summary>
        private bool VIPPoint(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            if (objMDLSellBill.NoNeedToComputeVipPoint)
            {
                return true;
            }
            VIPPointRule pointRule = new VIPPointRule();
            // The sale bill is posted first, then the split return bill. Empty IDs are skipped,
            // and the first failure returns false before the other bill is processed.
            foreach (string id in new string[] { objMDLSellBill.fchrRetailVouchID, objMDLSellBill.fchrBreakRetailVouchID })
            {
                if (!string.IsNullOrEmpty(id) && !pointRule.PointDispose(id, ITransaction, objMDLSellBill.PresellBillState, ref IsSubsequent, -1))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
