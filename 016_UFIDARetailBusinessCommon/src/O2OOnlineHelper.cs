/*
 * Exchanges retail e-commerce orders with a remote online service and turns the replies into
 * DataSets. DownLoadECOrders and QueryECOrders build a filter XML with GetXmlFormat and send it
 * through DoOnlineWork. The reply's root text is Base64 of UTF-8 XML, which is loaded into a
 * DataSet via a temp file. UploadECOrders and StopECOrders build their own filter XML, encrypt it
 * and call WSOnline directly. Every call's reply is checked by HaveError, which turns a Base64
 * Error element into a message. Local SQL lookups against Item, SettleStyle and Position fill in
 * codes, units and flags the remote side needs.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.WebServiceAgent.Online;
using UFIDA.Retail.Business.Common;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// Stateless: every member is static and shares only system parameters read through SysPara and
    /// Tools, so calls can come in any order.
    /// </summary>
    public class O2OOnlineHelper
    {
        /// <summary>
        /// 获取 X M L 格式
        /// </summary>
        /// <param name="queryParams">查询 参数</param>
        /// <returns></returns>
        private static string GetXmlFormat(O2OOrderQueryParams queryParams)
        {
            // Only Download and DownloadBack produce filters; for any other operation the builder
            // stays empty and the method returns an empty string.
            StringBuilder builder = new StringBuilder();
            // Each filter carries the operation as its integer enum value in fintType, followed by
            // search values from the caller and store identity values from SysPara.
            if (queryParams.queryEnum == O2OOrderOperEnum.Download)
            {
                builder.AppendFormat("<data><Filter>");

                //下载业务类型
                builder.AppendFormat("<MyFilter Field='fintType' Expression='' LMark='' Value='{0}' RMark=''/>", ((int)queryParams.queryEnum).ToString());
                builder.AppendFormat("<MyFilter Field='startdate' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.startDate);
                builder.AppendFormat("<MyFilter Field='enddate' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.endDate);
                builder.AppendFormat("<MyFilter Field='cusperson' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.cusPerson);
                builder.AppendFormat("<MyFilter Field='mobileno' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.mobileNo);
                builder.AppendFormat("<MyFilter Field='memberno' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.memberNo);
                builder.AppendFormat("<MyFilter Field='tradecode' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.tradeCode);

                builder.AppendFormat("<MyFilter Field='pickupcode' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.pickupCode);

                builder.AppendFormat("<MyFilter Field='items' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.items);
                // The account, exchange, store and warehouse values come from system parameters,
                // not from queryParams, so the caller cannot override them.
                builder.AppendFormat("<MyFilter Field='AccountID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("AccountId"));
                builder.AppendFormat("<MyFilter Field='ExchangeID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("ExchangeID"));
                builder.AppendFormat("<MyFilter Field='fchrStoreDefineID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("StoreId"));

                builder.AppendFormat("<MyFilter Field='ecOrderID' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.ecOrderID);

                builder.AppendFormat("<MyFilter Field='drpECOrderID' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.drpECOrderID);
                builder.AppendFormat("<MyFilter Field='WarehouseId' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("WarehouseId"));
                builder.AppendFormat("<MyFilter Field='StoreCode' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("StoreCode"));
                builder.Append("</Filter></data>");

            }
            else if (queryParams.queryEnum == O2OOrderOperEnum.DownloadBack)
            {
                // The return-order download sends a smaller set: no customer, member, pickup, item
                // or order ids, but the return waybill code instead.
                builder.AppendFormat("<data><Filter>");
                builder.AppendFormat("<MyFilter Field='fintType' Expression='' LMark='' Value='{0}' RMark=''/>", ((int)queryParams.queryEnum).ToString());
                builder.AppendFormat("<MyFilter Field='startdate' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.startDate);
                builder.AppendFormat("<MyFilter Field='enddate' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.endDate);
                builder.AppendFormat("<MyFilter Field='mobileno' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.mobileNo);
                builder.AppendFormat("<MyFilter Field='tradecode' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.tradeCode);
                builder.AppendFormat("<MyFilter Field='backwaybillcode' Expression='' LMark='' Value='{0}' RMark=''/>", queryParams.backWaybillCode);
                builder.AppendFormat("<MyFilter Field='AccountID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("AccountId"));
                builder.AppendFormat("<MyFilter Field='ExchangeID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("ExchangeID"));
                builder.AppendFormat("<MyFilter Field='fchrStoreDefineID' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("StoreId"));
                builder.AppendFormat("<MyFilter Field='WarehouseId' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("WarehouseId"));
                builder.AppendFormat("<MyFilter Field='StoreCode' Expression='' LMark='' Value='{0}' RMark=''/>", SysPara.GetString("StoreCode"));
                builder.Append("</Filter></data>");
            }
            // Values are inserted as given, with no XML escaping, so callers pass plain values.
            return builder.ToString();
        }

        /// <summary>
        /// 下载电商订单
        /// </summary>
        /// <param name="queryParams">查询 参数</param>
        /// <param name="message">参数说明</param>
        /// <returns></returns>
        public static DataSet DownLoadECOrders(O2OOrderQueryParams queryParams, ref string message)
        {
            String errString = String.Empty;
            // message is written only on failure; on success the caller's value is left as it was.
            string xmlString = GetXmlFormat(queryParams);
            String result = DoOnlineWork(xmlString, ref errString);
            DataSet dSet = null;

            Byte[] streamArray = null;
            String strStreamArray = null;
            string tempFile = string.Empty;
            
            // Any error text from the service wins over the result: the reply is then not parsed,
            // message gets the error and dSet stays null.
            if (String.IsNullOrEmpty(errString))
            {
                if (!String.IsNullOrEmpty(result))
                {
                    try
                    {
                        //读出XML
                        XmlDocument xmlDoc = new XmlDocument();
                        // The reply is XML whose root element's whole inner text is a Base64
                        // string; decoding it gives UTF-8 XML for the DataSet.
                        xmlDoc.LoadXml(result);
                        XmlElement books = xmlDoc.DocumentElement;
                        if (books != null)
                        {
                            streamArray = Convert.FromBase64String(books.InnerText);
                            strStreamArray = Encoding.UTF8.GetString(streamArray);
                            // The decoded XML is written to a fresh temp file and read back with
                            // ReadXml, so the DataSet infers its tables from that XML.
                            tempFile = Path.GetTempFileName();
                            using (FileStream fs = new FileStream(tempFile, FileMode.OpenOrCreate))
                            {
                                using (StreamWriter writer = new StreamWriter(fs, Encoding.UTF8))
                                {
                                    writer.Write(strStreamArray);
                                }
                            }

                            // A parse, Base64 or file failure is caught below, logged and reported
                            // through message, with dSet left null or partly filled.
                            dSet = new DataSet("NewDataSet");
                            dSet.ReadXml(tempFile);
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLine("解析O2O在线的返回串错误！详细：" + e.ToString());
                        message = e.Message;
                    }
                }
            }
            else
            {
                message = errString;
            }

            // Post-processing runs only when the first table has a sysstatus column; otherwise the
            // set is returned as read, or null.
            if (dSet != null && dSet.Tables.Count>0 && dSet.Tables[0].Columns.Contains("sysstatus"))
            {
                // Only orders with status Effective are kept, with their lines. Every other order and
                // its lines are dropped by rebuilding both tables from clones.
                DataRow[] retailVouchRows = dSet.Tables[0].Select("sysstatus='Effective'");
                DataRow[] retailVouchDetailRows;
                // Clones copy the schema with no rows, so the filtered rows can be added back in
                // order. The set must also hold a table named RetailVouchDetail.
                DataTable dtnew = dSet.Tables[0].Clone();
                DataTable dtnewDetail = dSet.Tables["RetailVouchDetail"].Clone();
                string fchrECOrderID = string.Empty;
                string fchrECOrderCode = string.Empty;
                string flotMoney = string.Empty;
                DataTable dtItem = null;

                if (retailVouchRows != null)
                {
                    for (int i = 0; i < retailVouchRows.Length; i++)
                    {
                        // Lines belong to an order when their fchrECOrderID matches the order's.
                        retailVouchDetailRows = dSet.Tables["RetailVouchDetail"].Select("fchrECOrderID='" + Tools.GetStringColumnValue(retailVouchRows[i]["fchrECOrderID"]) + "'");
                        // The gathering amount is recomputed from the lines: an order whose lines
                        // have flotMoney 30 and 20 ends with flotGatheringMoney 50, and one with
                        // no lines ends with 0.
                        retailVouchRows[i]["flotGatheringMoney"] ="0";
                        for (int j = 0; j < retailVouchDetailRows.Length; j++)
                        {
                            retailVouchRows[i]["flotGatheringMoney"] = Tools.GetDblColumnValue(retailVouchRows[i]["flotGatheringMoney"]) +
                                Tools.GetDblColumnValue(retailVouchDetailRows[j]["flotMoney"]);
                            // ItemArray copies the values, so the new tables hold their own rows
                            // rather than the ones read from the reply.
                            dtnewDetail.Rows.Add(retailVouchDetailRows[j].ItemArray);
                        }
                        dtnew.Rows.Add(retailVouchRows[i].ItemArray);
                    }
                }
                // This removes the table by the name RetailVouch while the code above read
                // Tables[0]. It relies on the first table being RetailVouch. The clone keeps that
                // name, so the filtered table takes its place; the lines' clone likewise.
                dSet.Tables.Remove("RetailVouch");
                dSet.Tables.Add(dtnew);
                dSet.Tables.Remove("RetailVouchDetail");
                dSet.Tables.Add(dtnewDetail);
                // dt is now the filtered lines table in the set, so the changes below land in the
                // returned DataSet.
                DataTable dt = dSet.Tables["RetailVouchDetail"];
                DataRow dr;
                // Free items run from 1 to 10. For each, when the row has a value in fchrFreeN,
                // the matching flag column is set to True; otherwise it keeps the default False.
                for (int n = 1; n < 11; n++)
                {
                    if (!dt.Columns.Contains("fbitFree" + n))
                    {
                        // The flag column is added only when the set has no fbitFreeN column of
                        // the same number.
                        DataColumn dataColumn = new DataColumn("启用自由项" + n, typeof(string));
                        dataColumn.DefaultValue = "False";
                        dt.Columns.Add(dataColumn);
                    }
                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        dr = dt.Rows[i];
                        if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["fchrFree" + n])))
                        {
                            dr["启用自由项" + n] = "True";
                        }
                    }
                }
                // With no open order left there is no line to look its items up for (an empty IN list).
                if (dt.Rows.Count == 0)
                {
                    return dSet;
                }
                // Builds a quoted, comma-separated id list for the SQL IN clause, doubling single
                // quotes: ids A1 and O'K give 'A1','O''K'.
                string strfilter = string.Empty;
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    dr=dt.Rows[i];
                    if (strfilter.Length > 0)
                    {
                        strfilter = strfilter + ",'" + Tools.GetStringColumnValue(dr["存货id"]).Replace("'", "''") + "'";
                    }
                    else
                    {
                        strfilter = strfilter + "'" + Tools.GetStringColumnValue(dr["存货id"]).Replace("'", "''") + "'";
                    }
                }
                // The Item query aliases the batch, validity and serial flags to the local column
                // names the lines use, so they line up by name with dt.
                DataTable dtResult = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                    "SELECT fbitIsStoredCard,fbitIsGiftToken,fintBackRule,fbitElecGift, fbitBatch as 是否批次管理,fbitValidday as 是否有效期管理,fbitSerialNo as 是否序列号管理,fchrItemID,fchrUnitID,fchrUnitName FROM Item WHERE fchrItemID IN(" + strfilter + ")");
                // Only columns the lines table lacks are added, with the types from the query;
                // columns already present keep their type.
                if (dtResult != null && dtResult.Rows.Count > 0)
                {
                    foreach (DataColumn temp in dtResult.Columns)
                    {
                        if (!dt.Columns.Contains(temp.ColumnName))
                        {
                            dt.Columns.Add(temp.ColumnName, temp.DataType);
                        }
                    }
                }
                // Each item row is matched to every line with the same 存货id, so two lines of one
                // item both get its unit and flags.
                for (int j = 0; j < dtResult.Rows.Count; j++)
                {
                    retailVouchDetailRows = dt.Select("存货id='" + Tools.GetStringColumnValue(dtResult.Rows[j]["fchrItemID"]) + "'");
                    if (retailVouchDetailRows != null && retailVouchDetailRows.Length > 0)
                    {
                        foreach (DataRow temp in retailVouchDetailRows)
                        {
                            // The unit name goes into 计量单位 and the unit id into fchrUnitID, both
                            // replacing what the download held.
                            temp["计量单位"] = Tools.GetStringColumnValue(dtResult.Rows[j]["fchrUnitName"]);
                            temp["fchrUnitID"] = Tools.GetStringColumnValue(dtResult.Rows[j]["fchrUnitID"]);
                            temp["fbitIsStoredCard"] = dtResult.Rows[j]["fbitIsStoredCard"];
                            temp["fbitIsGiftToken"] = dtResult.Rows[j]["fbitIsGiftToken"];
                            temp["fintBackRule"] = dtResult.Rows[j]["fintBackRule"];
                            temp["是否批次管理"] = dtResult.Rows[j]["是否批次管理"];
                            temp["是否有效期管理"] = dtResult.Rows[j]["是否有效期管理"];
                            temp["是否序列号管理"] = dtResult.Rows[j]["是否序列号管理"];
                        }
                    }
                }
                // AcceptChanges marks the rows unchanged, so the added values count as the loaded
                // state rather than pending edits.
                dt.AcceptChanges();
            }
            return dSet;
        }

        /// <summary>
        /// 查询电商官网订单状态
        /// </summary>
        /// <param name="queryParams">参数</param>
        /// <param name="message">参数说明</param>
        /// <returns></returns>
        public static int QueryECOrders(O2OOrderQueryParams queryParams, ref string message)
        {
            // Returns 1 when the order is not yet shipped, 0 when it is shipped, and -99 when the
            // state cannot be read. Any exception here also ends as -99.
            try
            {
                String errString = string.Empty;
                string xmlString = GetXmlFormat(queryParams);
                String result = DoOnlineWork(xmlString, ref errString);
                DataSet dSet = null;

                Byte[] streamArray = null;
                String strStreamArray = null;
                string tempFile = string.Empty;
                // For this back system the service's error text carries the answer: exactly the
                // text 未发货 gives 1; anything else, including no error, gives 0. The reply is not
                // parsed.
                if (SysPara.IsBackSystemDRP860())
                {
                    return (errString == "未发货") ? 1 : 0;
                }
                // With error text and any other back system, message gets the error, no DataSet is
                // built and the method ends with -99 below.
                if (String.IsNullOrEmpty(errString))
                {
                    if (!String.IsNullOrEmpty(result))
                    {
                        try
                        {
                            //读出XML
                            XmlDocument xmlDoc = new XmlDocument();
                            xmlDoc.LoadXml(result);
                            XmlElement books = xmlDoc.DocumentElement;
                            if (books != null)
                            {
                                streamArray = Convert.FromBase64String(books.InnerText);
                                strStreamArray = Encoding.UTF8.GetString(streamArray);
                                tempFile = Path.GetTempFileName();
                                using (FileStream fs = new FileStream(tempFile, FileMode.OpenOrCreate))
                                {
                                    using (StreamWriter writer = new StreamWriter(fs, Encoding.UTF8))
                                    {
                                        writer.Write(strStreamArray);
                                    }
                                }

                                dSet = new DataSet("NewDataSet");
                                dSet.ReadXml(tempFile);
                            }
                        }
                        catch (Exception e)
                        {
                            Logger.WriteLine("查询电商订单发货状态的返回串错误！详细：" + e.ToString());
                            message = e.Message;
                            // A reply that cannot be decoded or loaded returns -99 at once, with
                            // message set.
                            return -99;
                        }
                    }
                }
                else
                {
                    message = errString;
                }

                // Only a reply with exactly one retailvouch row is judged; none or several rows
                // fall through to -99.
                if (dSet != null && dSet.Tables.Contains("retailvouch") && dSet.Tables["retailvouch"].Rows.Count == 1)
                {
                   // The comparison ignores case: ShipConfirm, shipped or SHIPPED all give 0, and
                   // any other status, including empty, gives 1.
                   if (string.Compare(Tools.GetStringColumnValue(dSet.Tables["retailvouch"].Rows[0]["sysstatus"]), "ShipConfirm", true) == 0
                        || string.Compare(Tools.GetStringColumnValue(dSet.Tables["retailvouch"].Rows[0]["sysstatus"]), "Shipped", true) == 0)
                    {
                        return 0;
                    }
                    else return 1;
                }
                return -99; 
            }
            catch (Exception e)
            {
                Logger.WriteLine("查询电商订单发货状态的返回串错误！详细：" + e.ToString());
                return -99;
            }
        }

        /// <summary>
        /// 上传电商订单
        /// </summary>
        /// <param name="orders">订单</param>
        /// <param name="message">参数说明</param>
        /// <returns></returns>
        public static Boolean UploadECOrders(DataSet orders, ref string message)
        {
            string sFchrExpresscoID = string.Empty;//快递公司
            string sFchrExpressCode = string.Empty;//快递编码
            string sFchrDRPECOrderId = string.Empty;
            DataRow[] rows = null;
            // Works on a copy, so the columns and rows added below do not change the caller's
            // DataSet.
            DataSet dsnew = orders.Copy();
            DataTable dth = dsnew.Tables["RetailVouch"];

            // The header is row 0 of RetailVouch; the method sends one order per call.
            if (dth.Columns.Contains("fchrECOrderID")
                && dth.Rows[0]["fchrECOrderID"] != null
                && !string.IsNullOrEmpty(dth.Rows[0]["fchrECOrderID"].ToString()))
            {
                // For an order with an e-commerce id, every DS in the order code is removed:
                // DS1001 becomes 1001.
                dth.Rows[0]["fchrECOrderCode"] = Tools.GetStringColumnValue(dth.Rows[0]["fchrECOrderCode"]).Replace("DS", "");
            }
            // Carrier id and waybill code are taken before any change so they can go out as
            // filters of their own.
            sFchrExpresscoID = Tools.GetStringColumnValue(dth.Rows[0]["fchrExpresscoID"]);
            sFchrExpressCode = Tools.GetStringColumnValue(dth.Rows[0]["fchrExpressCode"]);
            // fchrOID is filled only when the column is new: fintOID 0 gives an empty string and
            // 57 gives 57. Each added header column below likewise gets its value only when it is
            // added.
            if (!dth.Columns.Contains("fchrOID"))
            {
                dth.Columns.Add("fchrOID", typeof(string));
                if (Convert.ToInt32(dth.Rows[0]["fintOID"])==0)
                {
                    dth.Rows[0]["fchrOID"] = "";
                }
                else
                {
                    dth.Rows[0]["fchrOID"] = dth.Rows[0]["fintOID"].ToString();
                }
            }
            if (!dth.Columns.Contains("fchrStoreType"))
            {
                dth.Columns.Add("fchrStoreType", typeof(string));
                dth.Rows[0]["fchrStoreType"] = Tools.GetStringSysPara("StoreType");       
            }
            if (!dth.Columns.Contains("fchrAccountID"))
            {
                dth.Columns.Add("fchrAccountID", typeof(string));
                dth.Rows[0]["fchrAccountID"] = Tools.GetStringSysPara("AccountId");       
            }
            if (!dth.Columns.Contains("fchrStoreDefineID"))
            {
                dth.Columns.Add("fchrStoreDefineID", typeof(string));
                dth.Rows[0]["fchrStoreDefineID"] = Tools.GetStringSysPara("StoreId");
            }
            // Position and warehouse code columns are added empty here and filled further down,
            // after the item lookup.
            DataTable dtd = dsnew.Tables["RetailVouchDetail"];
            if (!dtd.Columns.Contains("fchrPosCode"))
            {
                dtd.Columns.Add("fchrPosCode", typeof(string)); 
            }
            if (!dtd.Columns.Contains("fchrWarehouseCode"))
            {
                dtd.Columns.Add("fchrWarehouseCode", typeof(string));
            }
            // The payment block runs only when GatheringVouchDetail exists and has rows; otherwise
            // GatheringVouch is left as it is.
            DataTable dtpay = dsnew.Tables["GatheringVouchDetail"];
            DataTable dtpaysum = dsnew.Tables["GatheringVouch"];
            string strpaymsg = string.Empty;
            if (dtpay != null && dtpay.Rows.Count > 0)
            {
                if (!dtpay.Columns.Contains("fchrSettleCode"))
                {
                    dtpay.Columns.Add("fchrSettleCode", typeof(string));
                }
                if (!dtpay.Columns.Contains("fchrSettleName"))
                {
                    dtpay.Columns.Add("fchrSettleName", typeof(string));
                }
                string strfilter = null;
                string spaycode = null;
                string strref = null;
                string strre2 = null;
                DataRow drpayro = null;
                // dtpays keeps one row per settlement id. The first row seen for that id is
                // copied, and its flotMoney is set to the total over all rows with that id.
                DataTable dtpays = dtpay.Clone();
                DataRow[] daypayro = null;
                foreach (DataRow dr in dtpay.Rows)
                {
                    spaycode = Tools.GetStringColumnValue(dr["fchrSettleID"]);
                    if (strfilter == null)
                    {
                        strfilter = "'" + spaycode.Replace("'", "''") + "'";
                    }
                    else
                    {
                        strfilter = strfilter + ",'" + spaycode.Replace("'", "''") + "'";
                    }
                    strref = "fchrSettleID='" + spaycode + "'";
                    // Two cash rows of 30 and 20 thus become one cash row of 50, and a second row
                    // with the same id is skipped.
                    daypayro = dtpays.Select("fchrSettleID='" + spaycode + "'");
                    if (daypayro == null || daypayro.Length == 0)
                    {
                        drpayro = dtpays.NewRow();
                        drpayro.ItemArray = dr.ItemArray;
                        drpayro["flotMoney"] = Tools.GetDblColumnValue(dtpay.Compute("sum(flotMoney)", strref));
                        dtpays.Rows.Add(drpayro);
                    }
                }
                // The merged table takes the original name and replaces it in the set, so what is
                // uploaded has one row per settlement id.
                dtpays.TableName = dtpay.TableName;
                dsnew.Tables.Remove("GatheringVouchDetail");
                dsnew.Tables.Add(dtpays);
                dtpay = dtpays;
                // SettleStyle supplies the code and name for each settlement id that was paid
                // with.
                DataTable dtdpay = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                    "SELECT fchrSettleID,fchrSettleCode,fchrSettleName FROM SettleStyle WITH(NOLOCK) WHERE fchrSettleID IN (" + strfilter + ")");
                DataRow[] paydr = null;

                foreach (DataRow dr in dtdpay.Rows)
                {
                    // Rows of one settlement id are taken in ftinOrder order, while the ids
                    // themselves follow the order of the SettleStyle result.
                    paydr = dtpay.Select("fchrSettleID='" + dr["fchrSettleID"] + "'","ftinOrder ASC");
                    for (int i = 0; i < paydr.Length; i++)
                    {
                        paydr[i]["fchrSettleCode"] = Tools.GetStringColumnValue(dr["fchrSettleCode"]);
                        paydr[i]["fchrSettleName"] = Tools.GetStringColumnValue(dr["fchrSettleName"]);
                        // Builds the payment text as name followed by amount, joined with the
                        // full-width semicolon, e.g. Cash50；Card20 for those names and amounts.
                        if (!string.IsNullOrEmpty(strpaymsg))
                        {
                            strpaymsg = strpaymsg + "；" + Tools.GetStringColumnValue(paydr[i]["fchrSettleName"])
                                + Tools.GetStringColumnValue(paydr[i]["flotMoney"]);
                        }
                        else
                        {
                            strpaymsg = Tools.GetStringColumnValue(paydr[i]["fchrSettleName"])
                                + Tools.GetStringColumnValue(paydr[i]["flotMoney"]);
                        }
                    }

                }
                // The memo becomes the old memo and a full-width comma (when there was one), then
                // the gathering code, the current time, the store name and the payment text.
                dtpaysum.Rows[0]["fchrMemo"] = (string.IsNullOrEmpty(Tools.GetStringColumnValue(dtpaysum.Rows[0]["fchrMemo"])) ? "" : Tools.GetStringColumnValue(dtpaysum.Rows[0]["fchrMemo"]) + "，")
                    + Tools.GetStringColumnValue(dtpaysum.Rows[0]["fchrCode"]) + "，" + System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "，来自"
                    + SysPara.GetString("StoreName") + "；" + strpaymsg;
                if (!dtpaysum.Columns.Contains("fchrFinancialNo"))
                {
                    dtpaysum.Columns.Add("fchrFinancialNo", typeof(string));
                }
                if (!dtpaysum.Columns.Contains("fchrBusinessNo"))
                {
                    dtpaysum.Columns.Add("fchrBusinessNo", typeof(string));
                }
                if (!dtpaysum.Columns.Contains("fchrECTradeCode"))
                {
                    dtpaysum.Columns.Add("fchrECTradeCode", typeof(string));
                }
                // The trade code is copied from the header so the payment record can be matched to
                // the same trade.
                dtpaysum.Rows[0]["fchrECTradeCode"] = dth.Rows[0]["fchrECTradeCode"];
                // Both numbers are the store code followed by a document code: the financial one
                // uses the gathering code, the business one the header code.
                dtpaysum.Rows[0]["fchrFinancialNo"] = SysPara.GetString("StoreCode") + Tools.GetStringColumnValue(dtpaysum.Rows[0]["fchrCode"]);
                dtpaysum.Rows[0]["fchrBusinessNo"] = SysPara.GetString("StoreCode") + Tools.GetStringColumnValue(dth.Rows[0]["fchrCode"]);
            
            }


            // fchrWarehouseCode was already added above, so its second check does nothing.
            if (!dtd.Columns.Contains("fchrUnitID"))
            {
                dtd.Columns.Add("fchrUnitID", typeof(string));
            }
            if (!dtd.Columns.Contains("fchrItemCode"))
            {
                dtd.Columns.Add("fchrItemCode", typeof(string));
            }
            if (!dtd.Columns.Contains("fchrWarehouseCode"))
            {
                dtd.Columns.Add("fchrWarehouseCode", typeof(string));
            }
            // The item id list is built like the one in DownLoadECOrders, with quotes doubled.
            string strfilter1 = null;
            foreach (DataRow dr in dtd.Rows)
            {
                if (strfilter1 == null)
                {
                    strfilter1 = "'" + Tools.GetStringColumnValue(dr["fchrItemID"]).Replace("'", "''") + "'";
                }
                else
                {
                    strfilter1 = strfilter1 + ",'" + Tools.GetStringColumnValue(dr["fchrItemID"]).Replace("'", "''") + "'";
                }
            }
            DataTable dt = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                "SELECT fchrUnitID,fchrItemID,fchrItemCode FROM Item WITH(NOLOCK) WHERE fchrItemID IN (" + strfilter1 + ")");
            DataRow[] rows1 = null;
            // newlineid is added unconditionally, so the detail table must not already hold that
            // column.
            dtd.Columns.Add("newlineid", typeof(string));
            foreach (DataRow dr in dt.Rows)
            {
                rows1 = dtd.Select("fchrItemID='" + dr["fchrItemID"] + "'");
                foreach (DataRow temp in rows1)
                {
                    temp["fchrUnitID"] = Tools.GetStringColumnValue(dr["fchrUnitID"]);
                    temp["fchrItemCode"] = Tools.GetStringColumnValue(dr["fchrItemCode"]);
                    // The line key is the item code followed by free items 1 to 10, with ten ||
                    // separators for eleven parts; empty parts stay empty. Lines whose item is not
                    // in Item keep a null key.
                    temp["newlineid"] = Tools.GetStringColumnValue(temp["fchrItemCode"]) + "||" + Tools.GetStringColumnValue(temp["fchrFree1"]) + "||"
                        + Tools.GetStringColumnValue(temp["fchrFree2"]) + "||" + Tools.GetStringColumnValue(temp["fchrFree3"]) + "||"
                        + Tools.GetStringColumnValue(temp["fchrFree4"]) + "||" + Tools.GetStringColumnValue(temp["fchrFree5"]) + "||"
                        + Tools.GetStringColumnValue(temp["fchrFree6"]) + "||" + Tools.GetStringColumnValue(temp["fchrFree7"]) + "||"
                        + Tools.GetStringColumnValue(temp["fchrFree8"]) + "||" + Tools.GetStringColumnValue(temp["fchrFree9"]) + "||"
                        + Tools.GetStringColumnValue(temp["fchrFree10"]);
                }
            }
            // Serial numbers are linked only once: a RetailSerialNO table that already has
            // fchrECOrderDetailID is left as it is.
            if (dsnew.Tables.Contains("RetailSerialNO") && !dsnew.Tables["RetailSerialNO"].Columns.Contains("fchrECOrderDetailID"))
            {
                dsnew.Tables["RetailSerialNO"].Columns.Add("newlineid", typeof(string));
                dsnew.Tables["RetailSerialNO"].Columns.Add("fchrECOrderDetailID", typeof(string));
                dsnew.Tables["RetailSerialNO"].Columns.Add("fchrPID", typeof(string));
                for (int i = 0; i < dsnew.Tables["RetailSerialNO"].Rows.Count; i++)
                {
                    // Each serial row finds its line through fchrReceiptDetailID =
                    // fchrRetailVouchDetailID and takes that line's e-commerce line id and parent
                    // id.
                    rows = dsnew.Tables["RetailVouchDetail"].Select("fchrRetailVouchDetailID='" + Tools.GetStringColumnValue(dsnew.Tables["RetailSerialNO"].Rows[i]["fchrReceiptDetailID"]) + "'");
                    if (rows != null && rows.Length > 0)
                    {
                        dsnew.Tables["RetailSerialNO"].Rows[i]["fchrECOrderDetailID"] = rows[0]["fchrECOrderDetailID"];
                        dsnew.Tables["RetailSerialNO"].Rows[i]["fchrPID"] = rows[0]["fchrPID"];
                        // The serial key is rebuilt the same way as the line key, so serial and
                        // line match on it. It needs fchrItemCode, so it must run after the item
                        // lookup above.
                        dsnew.Tables["RetailSerialNO"].Rows[i]["newlineid"] = Tools.GetStringColumnValue(rows[0]["fchrItemCode"]) + "||" + Tools.GetStringColumnValue(rows[0]["fchrFree1"]) + "||"
                        + Tools.GetStringColumnValue(rows[0]["fchrFree2"]) + "||" + Tools.GetStringColumnValue(rows[0]["fchrFree3"]) + "||"
                        + Tools.GetStringColumnValue(rows[0]["fchrFree4"]) + "||" + Tools.GetStringColumnValue(rows[0]["fchrFree5"]) + "||"
                        + Tools.GetStringColumnValue(rows[0]["fchrFree6"]) + "||" + Tools.GetStringColumnValue(rows[0]["fchrFree7"]) + "||"
                        + Tools.GetStringColumnValue(rows[0]["fchrFree8"]) + "||" + Tools.GetStringColumnValue(rows[0]["fchrFree9"]) + "||"
                        + Tools.GetStringColumnValue(rows[0]["fchrFree10"]);
                    }
                }
                dsnew.AcceptChanges();
            }
            // The remote order id is read from the header after its columns have been added.
            sFchrDRPECOrderId = Tools.GetStringColumnValue(dth.Rows[0]["fchrDRPECOrderID"]);

            string sPosIds = string.Empty;
            string sPosId = string.Empty;
            DataRow rowd = null;
            // Each line gets the store's warehouse code, while only lines with a position id go
            // into the position lookup.
            for (int i = 0; i < dtd.Rows.Count; i++)
            {
                rowd = dtd.Rows[i];
                sPosId = Tools.GetStringColumnValue(rowd["fchrPosID"]);
                if (!string.IsNullOrEmpty(sPosId))
                {
                    if (sPosIds.Length > 0)
                    {
                        sPosIds = sPosIds + ",'" + sPosId.Replace("'", "''") + "'";
                    }
                    else
                    {
                        sPosIds = sPosIds + "'" + sPosId.Replace("'", "''") + "'";
                    }
                }
                rowd["fchrWarehouseCode"] = Tools.GetStringSysPara("WarehouseCode");
            }
            // The Position query runs only if some line has a position, which avoids an empty IN
            // list.
            if (!String.IsNullOrEmpty(sPosIds))
            {
                DataTable dtposIds = SqlAccess.ExecuteDataTable(SysPara.ConnectionString,
                   "SELECT fchrPosCode,fchrPosID FROM Position WHERE fchrPosID IN(" + sPosIds + ")");
                for (int i = 0; i < dtposIds.Rows.Count; i++)
                {
                    rows = dtd.Select("fchrPosID='" + Tools.GetStringColumnValue(dtposIds.Rows[i]["fchrPosID"]) + "'");
                    if (rows != null && rows.Length > 0)
                    {
                        foreach (DataRow temp in rows)
                        {
                            rowd = temp;
                            rowd["fchrPosCode"] = Tools.GetStringColumnValue(dtposIds.Rows[i]["fchrPosCode"]);
                        }
                    }
                }
            }

            // Marks the detail edits as accepted before the set is written out.
            dtd.AcceptChanges();

            // Writes the data without its schema (a copy in the temp folder, C:\ being no folder here). The upload itself sends the stream below.
            dsnew.WriteXml(Path.Combine(Path.GetTempPath(), "swc.xml"), XmlWriteMode.IgnoreSchema);
            // The set written to the stream is what is sent, Base64-encoded as the dataset filter
            // value.
            MemoryStream memoryStream = new MemoryStream();
            dsnew.WriteXml(memoryStream);
            Byte[] streamArray = memoryStream.ToArray();
            String strStreamArray = System.Convert.ToBase64String(streamArray);

            // Upload uses fintType 1. Carrier and waybill travel as filters of their own as well
            // as inside the header.
            string xmlString = @" <data><Filter>"
                + @"<MyFilter Field=""fintType"" Expression=""="" LMark="""" Value=""" + 1 + @""" RMark=""""/>"
                + @"<MyFilter Field=""dataset"" Expression=""="" LMark="""" Value=""" + strStreamArray + @""" RMark=""""/>"
                + @"<MyFilter Field=""AccountID"" Expression=""="" LMark="""" Value=""" + SysPara.GetString("AccountId") + @""" RMark=""""/>"
                + @"<MyFilter Field=""StoreType"" Expression=""="" LMark="""" Value=""" + SysPara.GetString("StoreType") + @""" RMark=""""/>"
                + @"<MyFilter Field=""fchrStoreDefineID"" Expression=""="" LMark="""" Value=""" + SysPara.GetString("StoreId") + @""" RMark=""""/>"
                + @"<MyFilter Field=""fchrDRPECOrderID"" Expression=""="" LMark="""" Value=""" + sFchrDRPECOrderId + @""" RMark=""""/>"
                + @"<MyFilter Field=""fchrLogisticsID"" Expression=""="" LMark="""" Value=""" + sFchrExpresscoID + @""" RMark=""""/>"
                + @"<MyFilter Field=""fchrExpressCode"" Expression=""="" LMark="""" Value=""" + sFchrExpressCode + @""" RMark=""""/>"
                + @"<MyFilter Field=""ExchangeID"" Expression=""="" LMark="""" Value=""" + SysPara.GetString("ExchangeID") + @""" RMark=""""/>"
                + @"<MyFilter Field=""Language""  Expression=""="" LMark="""" Value=""" + Tools.GetStringSysPara("UICultureName") + @""" RMark=""""/>"
                + @"</Filter></data>";
            // The plain request, including the whole Base64 DataSet, is logged before it is
            // encrypted.
            Logger.WriteLine(string.Format("电商订单上传:{0}", xmlString));
            xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
            
            WSOnline ws = new WSOnline();
            // Upload and stop set this longer timeout; DoOnlineWork keeps the default.
            ws.Timeout = 900000;
            string result = string.Empty;
            // Here a U8 SCM back system goes to O2OU8 and any other to O2ODRP, while DoOnlineWork
            // picks O2ODRP for DRP860 and O2OU8 otherwise.
            if (SysPara.IsBackSystemU8SCM())
            {
                result = ws.GetResult("O2OU8", xmlString);
            }
            else
            {
                result = ws.GetResult("O2ODRP", xmlString);
            }

            // An empty reply counts as success, and so does a reply HaveError cannot parse. An
            // exception from GetResult is not caught here and reaches the caller.
            if (!string.IsNullOrEmpty(result))
            {
                // On an error the cursor is restored before returning false, since the caller may
                // have shown a busy cursor.
                string erMsg = HaveError(result);
                if (!string.IsNullOrEmpty(erMsg))
                {
                    message = erMsg;
                    CursorHelper.RestoreCursor();
                    Logger.WriteLine(string.Format("更新电商订单状态错误:{0}", erMsg));
                    return false;
                }   
            }
            return true;
        }

        /// <summary>
        /// 停止电商订单
        /// </summary>
        /// <param name="u8ECOrderID">u8电商订单主键(下单生成的)</param>
        /// <param name="drpECOrderID">drp电商订单主键(点通知生成的)</param>
        /// <param name="message">参数说明</param>
        /// <returns></returns>
        public static Boolean StopECOrders(string u8ECOrderID, string drpECOrderID, ref string message)
        {
            // At least one of the two ids must be given; when both are empty nothing is sent.
            if (string.IsNullOrEmpty(u8ECOrderID) && string.IsNullOrEmpty(drpECOrderID))
            {
                Logger.WriteLine(string.Format("电商订单ID为空"));
                message = "电商订单ID为空";
                return false;
            }
            // Stop uses fintType 2 and sends both ids, either of which may be empty.
            string xmlString = " <data><Filter><MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"2\" RMark=\"\"/>"
                + "<MyFilter Field=\"fchrECOrderID\" Expression=\"=\" LMark=\"\" Value=\"" + u8ECOrderID + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"StoreType\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("StoreType") + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"fchrDRPECOrderID\" Expression=\"=\" LMark=\"\" Value=\"" + drpECOrderID + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"AccountID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("AccountId") + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("StoreId") + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"ExchangeID\" Expression=\"=\" LMark=\"\" Value=\"" + SysPara.GetString("ExchangeID") + "\" RMark=\"\"/>"
                + "<MyFilter Field=\"Language\"  Expression=\"=\" LMark=\"\" Value=\"" + Tools.GetStringSysPara("UICultureName") + "\" RMark=\"\"/>"
                + "</Filter></data>";
            // Both the service choice and the timeout work as in UploadECOrders.
            xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
            WSOnline ws = new WSOnline();
            ws.Timeout = 900000;
            string result = null;

            if (SysPara.IsBackSystemU8SCM())
            {
                result = ws.GetResult("O2OU8", xmlString);
            }
            else
            {
                result = ws.GetResult("O2ODRP", xmlString);
            }

            if (!string.IsNullOrEmpty(result))
            {
                string erMsg = HaveError(result);
                if (!string.IsNullOrEmpty(erMsg))
                {
                    message = erMsg;
                    CursorHelper.RestoreCursor();
                    Logger.WriteLine(string.Format("管理端错误提示:{0}", erMsg));
                    // message is set twice; the caller sees the error text with the prefix
                    // 更新U8订单状态错误：.
                    message = "更新U8订单状态错误：" + erMsg;
                    return false;
                }
            }
            // Success means no Error element in the reply, or an empty reply.
            return true;
        }

        /// <summary>
        /// Encrypts and sends a filter XML and returns the raw reply; error text goes out through
        /// errString, which callers check before the result.
        /// </summary>
        public static String DoOnlineWork(String xmlString, ref String errString)
        {
            // errString is cleared first, so a caller's stale text cannot be taken for a new
            // error.
            errString = "";
            string result = "";
            try
            {
                // The request is traced in plain text before encryption.
                Tracer.WriteLine("O2O在线字符串：" + xmlString);
                xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
                WSOnline ws = new WSOnline();
                if (SysPara.IsBackSystemDRP860())
                {
                    result = ws.GetResult("O2ODRP", xmlString);
                }
                else
                {
                    result = ws.GetResult("O2OU8", xmlString);
                }
                // A reply with an Error element fills errString but is still returned, so callers
                // must check errString first.
                if (!String.IsNullOrEmpty(result))
                    errString = HaveError(result);
            }
            catch (Exception e)
            {
                Logger.WriteLine(e.Message);
                // On an exception the result stays empty and errString takes
                // WSOnlineAgent.ExceptionMsg rather than the exception text, which only goes to
                // the log.
                errString = WSOnlineAgent.ExceptionMsg;

            }
            return result;
        }

        /// <summary>
        /// Returns the decoded error text from a service reply, or an empty string when there is
        /// none.
        /// </summary>
        public static String HaveError(String text)
        {
            string str = "";
            try
            {
                //读出XML
                XmlDocument xmlDoc = new XmlDocument();
                // A reply that is not XML is logged and counts as no error, because the empty
                // string is returned.
                xmlDoc.LoadXml(text);
                XmlElement books = xmlDoc.DocumentElement;
                // Only a direct child of the root named Error counts; its text is Base64 of UTF-8
                // and decodes to the message.
                XmlNode errorXmlNode = books.SelectSingleNode("Error");
                if (errorXmlNode != null)
                {
                    Byte[] streamArray = Convert.FromBase64String(errorXmlNode.InnerText);
                    str = Encoding.UTF8.GetString(streamArray);
                }
            }
            catch (Exception)
            {
                Logger.WriteLine("解析O2O在线的返回串错误！详细：" + text);
            }

            // Callers treat a non-empty return as failure and an empty one as success.
            return str;
        }
    }
}
