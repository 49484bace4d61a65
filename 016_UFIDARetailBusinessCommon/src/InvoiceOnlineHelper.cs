/*
 * Builds an electronic invoice request from a retail voucher DataSet with "Main" and "Detail"
 * tables and sends it to the online service. The public MakeInvoice reads the first Main row and
 * turns each Detail row that has an item code into an InvoiceDetail, stopping early when a rule
 * fails. The private overload then checks the connection and hands the serialized InvoiceParameter
 * to DoOnlineWork. DoOnlineWork runs a BackgroundWorker that encrypts the XML, calls
 * WSOnline.GetResult and extracts any "Error" text. The error text comes back through the static
 * objResult, which the completion handler writes and DoOnlineWork reads. Callers get 0 when the
 * send reports no error, 1 when the invoice is refused but the retail record may still be
 * produced, and -1 on failure.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml;
using System.ComponentModel;
using UFIDA.Retail.WebServiceAgent;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using System.Windows.Forms;

namespace UFIDA.Retail.Business.Common
{
    public class InvoiceOnlineHelper
    {
        #region private fields

        private static FrmWaitting frmWaiting = null;
        /// <summary>
        /// Passed as the first argument to WSOnline.GetResult so the service knows which handler
        /// processes the request.
        /// </summary>
        private const string InvoiceHandleID = "einvoice";

        #endregion

        /// <summary>
        /// Written by backgroundWorker_RunWorkerCompleted and read by DoOnlineWork as the error
        /// string. Because it is static, every call in the process shares one value.
        /// </summary>
        private static object objResult;

        #region 开电子普通发票

        /// <summary>
        /// 处理发票
        /// </summary>
        /// <param name="ds"></param>
        /// <param name="messageOut"></param>
        /// <returns>0表示零售日报处理成功,-1电子普通发票处理失败 1电子普票失败,但不阻碍零售日报记录产生</returns>
        //  因为电子普通发票影响是否同时生成零售日记,所以只要错误就认为调用失败
        public static int MakeInvoice(DataSet ds, ref string messageOut)
        {
            // Any exception thrown while the parameter is built, such as a missing table or
            // column, no Main row, or an unparsable date, is caught below and returns -1 with the
            // exception message.
            try
            {
                // Only row 0 of Main is read. Header values come from that row alone.
                DataTable dtbMain = ds.Tables["Main"];
                DataTable dtbDetail = ds.Tables["Detail"];
                InvoiceParameter invoiceParameter = new InvoiceParameter();

                //操作类型为退货操作，则转选择该操作类型，fbitNegative为是否退货
                if (Tools.GetStringColumnValue(dtbMain.Rows[0]["fbitNegative"]) == "1")
                    invoiceParameter.operateType = InvoiceOperateType.unsaled;

                // For a return, the referenced original voucher ID is sent instead of this
                // voucher's own ID. A return with no referenced voucher returns 1: no invoice is
                // issued, but the retail record can still be generated.
                if (Tools.GetStringColumnValue(dtbMain.Rows[0]["fbitNegative"]) == "1")
                {
                    if (Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrCoRetailVouchID"]) == string.Empty)
                        return 1;  //退货，但没有参照销售则不开电子发票，但是生成零售日记出来
                    invoiceParameter.fchrRetailVouchID = Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrCoRetailVouchID"]);
                }
                else
                {
                    invoiceParameter.fchrRetailVouchID = Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrRetailVouchID"]);
                }

                invoiceParameter.fchrcode = Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrCode"]);
                // fdtmDate is passed on as text and is also parsed with Convert.ToDateTime for the
                // invalid date. With eInvoiceAllowTime set to 30, the invalid date is fdtmDate
                // plus 30 days.
                invoiceParameter.fdtmdate = Tools.GetStringColumnValue(dtbMain.Rows[0]["fdtmDate"]);

                //设置发票作废日期
                invoiceParameter.fdtmInvalidDate = (Convert.ToDateTime(Tools.GetStringColumnValue(dtbMain.Rows[0]["fdtmDate"]))).AddDays(SysPara.GetInteger("eInvoiceAllowTime")).ToString();
                invoiceParameter.fchrMaker = Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrMaker"]);
                // The memo joins the remark, StoreName, a space and the voucher code. There is no
                // separator between the remark and the store name.
                invoiceParameter.fchrMemo = Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrRemark"]) + Tools.GetStringSysPara("StoreName") + " " + Tools.GetStringColumnValue(dtbMain.Rows[0]["fchrCode"]);
                invoiceParameter.fchrFPLX = Tools.GetStringSysPara("FPLX");
                // Sums XMJE over the included rows. For a sale, a sum of exactly 0 stops invoicing
                // with 1 after the loop.
                double totalMoney = 0;//实销金额，不能为0	
                invoiceParameter.invoiceDetailInfo = new List<InvoiceDetail>();

                // Rows with an empty fchrItemCode are skipped entirely. They add nothing to the
                // total and produce no detail.
                for (int i = 0; i < dtbDetail.Rows.Count; i++)
                {
                    DataRow rowItem = dtbDetail.Rows[i];
                    if (Tools.GetStringColumnValue(rowItem["fchrItemCode"]) != string.Empty)
                    {
                        InvoiceDetail detail = new InvoiceDetail();

                        detail.CHBM = Tools.GetStringColumnValue(rowItem["fchrItemCode"]);//货品编码			
                        detail.XMMC = Tools.GetStringColumnValue(rowItem["fchrItemName"]);
                        detail.GGXH = Tools.GetStringColumnValue(rowItem["fchrSpec"]);
                        detail.DW = Tools.GetStringColumnValue(rowItem["fchrUnitName"]);
                        detail.XMSL = Tools.GetDblColumnValue(rowItem["flotQuantity"]);
                        detail.XMDJ = Tools.GetDblColumnValue(rowItem["flotPrice"]);

                        // ToString uses these four values: a quote price different from XMDJ
                        // produces a discount line, and the card and gift apportions are
                        // subtracted from the amounts.
                        detail.flotQuotePrice = Tools.GetDblColumnValue(rowItem["flotQuotePrice"]);
                        detail.flotCardApportion = Tools.GetDblColumnValue(rowItem["flotCardApportion"]);
                        detail.flotGiftApportion = Tools.GetDblColumnValue(rowItem["flotGiftApportion"]);
                        detail.flotMoney = Tools.GetDblColumnValue(rowItem["flotMoney"]);

                        //值不应截断，倒冲成功的电子发票应与实际折扣力度进行倒冲
                        detail.XMJE = Tools.GetDblColumnValue(rowItem["flotMoney"])+Tools.GetDblColumnValue(rowItem["flotdiscount"]);
                        detail.XMJSHJ = Tools.GetDblColumnValue(rowItem["flotMoney"])+Tools.GetDblColumnValue(rowItem["flotdiscount"]);

                        // XMJE equals flotMoney plus flotdiscount. For example, money 90 with
                        // discount 10 adds 100 to the total.
                        totalMoney += detail.XMJE;

                        Logger.WriteLine("零售单原始税率:" + Tools.GetStringColumnValue(rowItem["floatSaleTax"]));
                        // floatSaleTax is a percentage turned into a fraction, so 13 becomes 0.13.
                        // Both log lines print the raw column value.
                        detail.SL = Tools.GetDblColumnValue(rowItem["floatSaleTax"]) / 100;
                        Logger.WriteLine("零售单上传税率:" + Tools.GetStringColumnValue(rowItem["floatSaleTax"]));

                        // The column name comes from the eInvoicedef system parameter. If the
                        // Detail table has that column and this row's value is empty, the method
                        // returns 1 with the item name in the message.
                        if (Tools.GetStringColumnValue(dtbMain.Rows[0]["fbitNegative"]) == "0")
                        {
                            if (dtbDetail.Columns.Contains(SysPara.GetString("eInvoicedef")))
                            {
                                if (Tools.GetStringColumnValue(rowItem[SysPara.GetString("eInvoicedef")]) == string.Empty)
                                {
                                    messageOut = detail.XMMC + "商品税收分类码为空，不能开电子发票";
                                    return 1;
                                }
                            }
                        }
                        // This check runs whatever fbitNegative holds, so return vouchers are
                        // stopped by an empty classification code as well.
                        if (dtbDetail.Columns.Contains(SysPara.GetString("eInvoicedef")))
                        {
                            if (Tools.GetStringColumnValue(rowItem[SysPara.GetString("eInvoicedef")]) == string.Empty)
                            {
                                messageOut = detail.XMMC + "商品税收分类码为空，不能开电子发票";
                                return 1;
                            }
                        }

                        // SE is based on flotMoney, not XMJE. Money 90 at 0.13 gives 11.7, and
                        // ToString sums SE into the header tax total.
                        detail.SE = Tools.GetDblColumnValue(rowItem["flotMoney"]) * detail.SL;
                        // Both fields get the 0-based index in the Detail table, which still
                        // counts skipped rows. ToString numbers its output lines itself.
                        detail.HH = i.ToString();
                        detail.ZKHHH = i.ToString();
                        if (dtbDetail.Columns.Contains(SysPara.GetString("eInvoicedef")))
                        {
                            detail.SPBM = Tools.GetStringColumnValue(rowItem[SysPara.GetString("eInvoicedef")]);
                        }
                        if (detail.SPBM == "")//订制发票商品编码,为空则不插入发票
                        {
                            messageOut = detail.XMMC + "商品税收分类码为空，不能开电子发票";
                            return 1;
                        }
                        // These fields are fixed for every row, and ToString does not emit them.
                        detail.ZXBM = string.Empty;
                        detail.YHZCBS = 0;
                        detail.LSLBS = string.Empty;
                        detail.ZZSTSGL = string.Empty;

                        invoiceParameter.invoiceDetailInfo.Add(detail);
                    }

                }
                // Only sales need a non-zero total. Returns go on with their voucher ID alone.
                if (Tools.GetStringColumnValue(dtbMain.Rows[0]["fbitNegative"]) == "0")
                {
                    if (totalMoney == 0)
                    {
                        messageOut = "实销金额为0不能开票！";
                        return 1;
                    }
                }
                // The private overload's 0, 1 or -1 becomes this method's result.
                return MakeInvoice(invoiceParameter, ref messageOut);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                messageOut = ex.Message;
                return -1;
            }

        }


        /// <summary>
        /// Returns -1 for a null parameter, an empty detail list, no connection or an exception. It
        /// returns 1 when the service reported an error text, and 0 otherwise.
        /// </summary>
        private static int MakeInvoice(InvoiceParameter invoiceParameter, ref string messageOut)
        {

            #region private variine
            messageOut = "";
            int ret = -1;
            bool bok = false;
            string xmlString = "";
            string errString = "";
            #endregion

            try
            {

                if (invoiceParameter == null)
                {
                    messageOut = "InvoiceOnlineHelper.InvoiceParameter 参数无效！";
                    return ret;
                }
                if (invoiceParameter.invoiceDetailInfo == null || invoiceParameter.invoiceDetailInfo.Count == 0)
                {
                    messageOut = "InvoiceOnlineHelper.invoiceDetailInfo 子表明细为空！";
                    return ret;
                }

                // Connectivity is checked before serializing. When it fails, the caller gets
                // WSOnlineAgent.DisConnectMsg.
                bok = BusinessHelper.IsConnecttion();
                if (!bok)
                {
                    messageOut = WSOnlineAgent.DisConnectMsg;
                    return ret;
                }

                // For a sale this holds the header, totals and line content. For other operation
                // types it holds only the identifying fields.
                xmlString = invoiceParameter.ToString();
                // The DataSet return value is ignored. The outcome depends only on errString,
                // where null or empty means success.
                DoOnlineWork(xmlString, ref errString);
                if (!String.IsNullOrEmpty(errString))
                {
                    messageOut = errString;
                    ret = 1;
                }
                else
                {
                    ret = 0;
                }
                return ret;

            }
            catch (Exception ex)
            {
                Logger.WriteLine("InvoiceOnlineHelper error:" + ex.ToString());
                // The exception detail goes only to the log. The caller receives the generic alert
                // text.
                messageOut = WSOnlineAgent.AlertMsg;
                return ret;
            }

        }

        #endregion

        #region async work

        /// <summary>
        /// Starts a new BackgroundWorker with the XML as its argument, then copies objResult into
        /// errString. The "as string" cast yields null when objResult holds no string, and the
        /// method itself returns null.
        /// </summary>
        private static DataSet DoOnlineWork(string xmlString, ref string errString)
        {
            errString = "";
            // The handlers are attached before RunWorkerAsync so that both the work and the
            // completion handler run for this worker.
            BackgroundWorker myService = new BackgroundWorker();
            myService.DoWork += new DoWorkEventHandler(backgroundWorker_DoWork);
            myService.RunWorkerCompleted += new RunWorkerCompletedEventHandler(backgroundWorker_RunWorkerCompleted);
            myService.RunWorkerAsync(xmlString);

            errString = objResult as string;

            return null;
        }

        /// <summary>
        /// Runs on the worker thread. It sets the UI culture, encrypts the XML with
        /// DESCryptoServiceHelper, calls GetResult with the "einvoice" handle and parses a
        /// non-empty reply for an Error node.
        /// </summary>
        private static void backgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            string message = string.Empty;
            try
            {
                BusinessHelper.SetUICultureInfo();
                string xmlString = e.Argument as string;
                xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
                UFIDA.Retail.WebServiceAgent.WSOnline proxy = new UFIDA.Retail.WebServiceAgent.WSOnline();
                string resultValue = proxy.GetResult(InvoiceHandleID, xmlString);
                if (!String.IsNullOrEmpty(resultValue))
                    message = HaveError(resultValue);

            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                // A failure in encryption, the proxy call or parsing is replaced by a fixed
                // resource message.
                message = UFIDA_Retail_Business_Common.RES_STR_INFO_0017;
            }
            finally
            {
                if (message == "")
                {
                    e.Result = message;
                }
            }

        }


        #endregion

        #region 处理返回
        /// <summary>
        /// Decodes the base64 text of the root's child element named by dataType as UTF-8. It
        /// returns "" when that element is missing or the XML or base64 is invalid; the failure is
        /// logged with the input. outValue is only cleared here.
        /// </summary>
        public static string GetReturnMessage(string dataType, string inXml, ref string outValue)
        {
            string messageOut = "";
            outValue = "";

            try
            {
                XmlDocument xd = new XmlDocument();
                // With no resolver, loading the reply does not fetch external resources such as
                // DTDs.
                xd.XmlResolver = null;
                xd.LoadXml(inXml);
                XmlElement rt = xd.DocumentElement;
                XmlNode resultNode = rt.SelectSingleNode(dataType);

                if (resultNode != null)
                {
                    // Invalid base64 throws a FormatException, which the catch below logs.
                    byte[] a = Convert.FromBase64String(resultNode.InnerText);
                    messageOut = System.Text.Encoding.UTF8.GetString(a);
                }
                xd = null;
                return messageOut;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("InvoiceOnlineHelper.GetReturnMessage异常，消息：" + ex + "，管理端返回：" + inXml);
            }
            return messageOut;

        }

        #endregion

        #region 判断返回信息有没有错误

        /// <summary>
        /// Uses the same base64 and UTF-8 decoding on the root's "Error" child. An empty result
        /// means no error was found, including when the reply is not valid XML.
        /// </summary>
        private static string HaveError(string text)
        {
            string messageOut = "";
            try
            {
                XmlDocument xd = new XmlDocument();
                xd.XmlResolver = null;
                xd.LoadXml(text);
                XmlElement rt = xd.DocumentElement;
                XmlNode resultNode = rt.SelectSingleNode("Error");
                if (resultNode != null)
                {
                    byte[] a = Convert.FromBase64String(resultNode.InnerText);
                    messageOut = System.Text.Encoding.UTF8.GetString(a); ;

                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("解析在线返回串错误！详细：" + ex.Message);
            }
            return messageOut;
        }

        #endregion

        /// <summary>
        /// Runs when the worker finishes. It stores the worker's result in the shared objResult
        /// that DoOnlineWork reads.
        /// </summary>
        private static void backgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            objResult = e.Result;
        }
    }
}
