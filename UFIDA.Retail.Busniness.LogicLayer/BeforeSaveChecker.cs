using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Busniness.LogicLayer
{
    /// <summary>
    /// Checks a voucher's data set (DTDetail, with DTSerialNo and DTSavingCardNO linked to the
    /// detail rows by fchrReceiptDetailID = the row's DetailPKID) before it is saved: the serial
    /// numbers and stored cards each line needs, then their state at the head office, which it sets
    /// to sold (or back, for returns) when it is reached.
    /// </summary>
    public class BeforeSaveChecker
    {
        /// <summary>
        /// The detail key column of the voucher being saved.
        /// </summary>
        public string DetailPKID { get; set; }

        /// <summary>
        /// True when the cards and numbers are given away (stock documents, point redemption), not sold.
        /// </summary>
        public bool IsGift { get; set; }

        /// <summary>
        /// The sale's member, sent with the serial numbers.
        /// </summary>
        public string VIPConsumerID { get; set; }

        /// <summary>
        /// With bCheck the serial numbers are counted against the lines (and isUsedLocal tells that
        /// the head office can't be reached, so only this check counts); without it they are set to
        /// sold at the head office.
        /// </summary>
        public bool DoCheckSerialNo(DataSet ds, ref string message, ref bool isUsedLocal, bool bCheck)
        {
            message = "";
            DataTable dtSN = NumberRows(ds, ApplicationConstraints.SerialNoTableName, "fbitSerialNo", ApplicationConstraints.SETIALNONAME, ref message);
            if (dtSN == null)
            {
                return message.Length == 0;
            }
            if (bCheck)
            {
                isUsedLocal = !BusinessHelper.IsConnecttion();
                return true;
            }
            SetTypes(ds, dtSN);
            string error = "";
            bool result = SNOnlineOperator.SetSNStatus(SNOperationType.Sold, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"),
                VIPConsumerID ?? string.Empty, DateTime.Now, dtSN, ref error, null);
            message = error ?? "";
            return result;
        }

        /// <summary>
        /// Gives the serial numbers that DoCheckSerialNo set back at the head office.
        /// </summary>
        public bool CancelSerialNo(DataSet ds, ref string message)
        {
            message = "";
            if (ds == null || !ds.Tables.Contains(ApplicationConstraints.SerialNoTableName) || ds.Tables[ApplicationConstraints.SerialNoTableName].Rows.Count == 0)
            {
                return true;
            }
            DataTable dtSN = ds.Tables[ApplicationConstraints.SerialNoTableName].Copy();
            SetTypes(ds, dtSN);
            foreach (DataRow dr in dtSN.Rows)
            {
                dr["fchrType"] = Tools.GetStringColumnValue(dr["fchrType"]) == "saled" ? "unsaled" : "saled";
            }
            bool needCancel = false;
            string error = "";
            bool result = SNOnlineOperator.SetVIPSNBack(SNOperationType.Back, Tools.GetStringSysPara("AccountId"), Tools.GetStringSysPara("StoreId"),
                DateTime.Now, 0, dtSN, ref needCancel, ref error);
            message = error ?? "";
            return result;
        }

        /// <summary>
        /// Counts the stored cards against the lines, then sets them sold at the head office;
        /// bNeedCancel comes back true when they were set there (so a failed save must cancel them).
        /// With bOnline false only the count is checked.
        /// </summary>
        public bool DoCheckSavingCardNO(DataSet ds, ref string message, ref bool bNeedCancel, bool bOnline)
        {
            if (!FirstCheckSavingCardNO(ds, ref message, ref bNeedCancel, bOnline))
            {
                return false;
            }
            return SecondCheckSavingCardNO(ds, ref message, ref bNeedCancel, bOnline);
        }

        /// <summary>
        /// The stored-card count of each card line, before anything is paid.
        /// </summary>
        public bool FirstCheckSavingCardNO(DataSet ds, ref string message, ref bool isFromPay, bool bOnline)
        {
            message = "";
            NumberRows(ds, ApplicationConstraints.SavingCardNOTableName, "fbitIsStoredCard", "fchrSCNO", ref message);
            return message.Length == 0;
        }

        /// <summary>
        /// Sets the voucher's stored cards sold (given, with IsGift) at the head office, with the
        /// amount of their lines; bNeedCancel tells whether that was done.
        /// </summary>
        public bool SecondCheckSavingCardNO(DataSet ds, ref string message, ref bool bNeedCancel, bool bOnline)
        {
            message = "";
            bNeedCancel = false;
            if (!bOnline || ds == null || !ds.Tables.Contains(ApplicationConstraints.SavingCardNOTableName))
            {
                return true;
            }
            DataTable dtCard = ds.Tables[ApplicationConstraints.SavingCardNOTableName].Copy();
            if (dtCard.Rows.Count == 0)
            {
                return true;
            }
            foreach (string column in new[] { "fbitSaled", "fbitIsGift", "flotAmount", "flotDisAmount", "flotRealAmount" })
            {
                if (!dtCard.Columns.Contains(column)) dtCard.Columns.Add(column, typeof(string));
            }
            if (!dtCard.Columns.Contains("fchrItemID")) dtCard.Columns.Add("fchrItemID", typeof(string));
            foreach (DataRow dr in dtCard.Rows)
            {
                DataRow line = DetailRow(ds, dr);
                double quantity = line == null ? 1 : Tools.GetDblColumnValue(line["flotQuantity"]);
                double money = line == null || quantity == 0 ? 0 : Tools.GetDblColumnValue(line["flotMoney"]) / Math.Abs(quantity);
                dr["fbitSaled"] = quantity < 0 ? "0" : "1";
                dr["fbitIsGift"] = IsGift ? "1" : "0";
                dr["flotAmount"] = money.ToString();
                dr["flotDisAmount"] = money.ToString();
                dr["flotRealAmount"] = money.ToString();
                if (line != null && line.Table.Columns.Contains("fchrItemID")) dr["fchrItemID"] = Tools.GetStringColumnValue(line["fchrItemID"]);
            }
            string error = "";
            bool result = CardOnLineHelper.SetCardSaleStatus(dtCard, ref error);
            message = error ?? "";
            bNeedCancel = result;
            return result;
        }

        /// <summary>
        /// A returned line (negative quantity) must name its return reason.
        /// </summary>
        public bool DoCheckBackID(DataRow row)
        {
            return Tools.GetDblColumnValue(row["flotQuantity"]) >= 0 || !string.IsNullOrEmpty(Tools.GetStringColumnValue(row["fchrBackID"]));
        }

        /// <summary>
        /// The line must name its position.
        /// </summary>
        public bool DoCheckPosID(DataRow row)
        {
            string posID = Tools.GetStringColumnValue(row["fchrPosID"]);
            return posID.Length > 0 && posID != ApplicationConstraints.NullValueID;
        }

        /// <summary>
        /// The line's batch must be one the store has held of the item.
        /// </summary>
        public bool CheckBatchCode(DataRow row)
        {
            string batch = Tools.GetStringColumnValue(row["fchrBatchCode"]);
            if (batch.Length == 0)
            {
                return false;
            }
            object count = SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text,
                "SELECT COUNT(*) FROM ItemStocks WHERE fchrItemID = @fchrItemID AND fchrBatchCode = @fchrBatchCode",
                new SqlParameter("@fchrItemID", Tools.GetStringColumnValue(row["fchrItemID"])), new SqlParameter("@fchrBatchCode", batch));
            return Tools.GetIntColumnValue(count) > 0;
        }

        /// <summary>
        /// The number rows of the voucher (null when it has none), after checking that each line
        /// flagged by flagColumn has as many numbers as its quantity and that no number is repeated;
        /// message tells the first fault.
        /// </summary>
        private DataTable NumberRows(DataSet ds, string tableName, string flagColumn, string numberColumn, ref string message)
        {
            if (ds == null || !ds.Tables.Contains(ApplicationConstraints.DetailTableName))
            {
                return null;
            }
            DataTable numbers = ds.Tables.Contains(tableName) ? ds.Tables[tableName] : null;
            DataTable detail = ds.Tables[ApplicationConstraints.DetailTableName];
            if (detail.Columns.Contains(flagColumn) && detail.Columns.Contains(DetailPKID ?? string.Empty))
            {
                foreach (DataRow line in detail.Rows)
                {
                    if (line.RowState == DataRowState.Deleted || !Tools.GetBoolColumnValue(line[flagColumn]))
                    {
                        continue;
                    }
                    int count = numbers == null ? 0 : numbers.Select(string.Format("{0}='{1}'", ApplicationConstraints.SNRECEIPTDETAILIDNAME,
                        Tools.GetStringColumnValue(line[DetailPKID]).Replace("'", "''"))).Length;
                    double quantity = Math.Abs(Tools.GetDblColumnValue(line["flotQuantity"]));
                    if (count != quantity)
                    {
                        message = string.Format("商品{0}有{1}个号码，与数量{2}不符！", LineName(line), count, quantity);
                        return null;
                    }
                }
            }
            if (numbers == null || numbers.Rows.Count == 0)
            {
                return null;
            }
            HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (DataRow dr in numbers.Rows)
            {
                if (dr.RowState != DataRowState.Deleted && !seen.Add(Tools.GetStringColumnValue(dr[numberColumn])))
                {
                    message = string.Format("号码{0}重复录入！", dr[numberColumn]);
                    return null;
                }
            }
            return numbers.Copy();
        }

        /// <summary>
        /// Marks each serial number sold, or back when its line is a return.
        /// </summary>
        private void SetTypes(DataSet ds, DataTable dtSN)
        {
            if (!dtSN.Columns.Contains("fchrType")) dtSN.Columns.Add("fchrType", typeof(string));
            foreach (DataRow dr in dtSN.Rows)
            {
                DataRow line = DetailRow(ds, dr);
                bool back = line != null && Tools.GetDblColumnValue(line["flotQuantity"]) < 0;
                dr["fchrType"] = back ? "unsaled" : "saled";
            }
        }

        private DataRow DetailRow(DataSet ds, DataRow number)
        {
            DataTable detail = ds.Tables[ApplicationConstraints.DetailTableName];
            if (detail == null || !detail.Columns.Contains(DetailPKID ?? string.Empty) || !number.Table.Columns.Contains(ApplicationConstraints.SNRECEIPTDETAILIDNAME))
            {
                return null;
            }
            DataRow[] rows = detail.Select(string.Format("{0}='{1}'", DetailPKID, Tools.GetStringColumnValue(number[ApplicationConstraints.SNRECEIPTDETAILIDNAME]).Replace("'", "''")));
            return rows.Length > 0 ? rows[0] : null;
        }

        private static string LineName(DataRow line)
        {
            return line.Table.Columns.Contains("fchrItemName") ? Tools.GetStringColumnValue(line["fchrItemName"]) : "";
        }
    }
}
