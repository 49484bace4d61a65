/*
 * Sends deposit requests to the online handler while a modal wait form blocks the UI. Each public
 * method turns its filter or voucher into an XML string with ToString and passes it to
 * DoOnlineWork. That method starts a BackgroundWorker and shows the wait form. The worker posts
 * the string to WSOnline under the "Deposit" handle, checks the reply for an Error node and
 * decodes a DataSet. The completion handler stores the result in a static field and closes the
 * form, and DoOnlineWork then reads it. Because the form and result are static fields, only one
 * request may be in progress at a time.
 */
using System;
using System.Text;
using UFIDA.Retail.Common;
using System.Data;
using System.Xml;
using System.Windows.Forms;
using System.ComponentModel;

using UFIDA.Retail.Utility;
using UFIDA.Retail.WebServiceAgent.Online;
using UFIDA.Retail.WebServiceAgent;


namespace UFIDA.Retail.Business.Common
{
    public class DepositOnlineOperator
    {
        /// <summary>
        /// Created anew for each request in DoOnlineWork and closed by the completion handler,
        /// which is what ends the modal ShowDialog wait.
        /// </summary>
        private static FrmWaitting frmWaiting = null;
        public const string HandleID = "Deposit";
        /// <summary>
        /// Holds the worker's result, either a DataSet or an error string; it is written by the
        /// completion handler and read by DoOnlineWork after the dialog closes.
        /// </summary>
        private static Object objResult;

        /// <summary>
        /// Like every public method here, it returns the DataSet from the reply, or null with
        /// errorString filled when the request fails.
        /// </summary>
        public static DataSet GetItemInfo(QueryItemsFilter filter, ref string errorString)
        {
            return DoOnlineWork(filter.ToString(), ref errorString);
        }

        public static DataSet SaveDepositVouch(DepositInfo filter, ref string errorString)
        {
            return DoOnlineWork(filter.ToString(), ref errorString);
        }

        public static DataSet SaveDepositAdjustVouch(DepositAdjustInfo filter, ref string errorString)
        {
            return DoOnlineWork(filter.ToString(), ref errorString);
        }

        /// <summary>
        /// 获取寄存单列表
        /// </summary>
        /// <param name="filter"></param>
        /// <param name="errorString"></param>
        /// <returns></returns>
        public static DataSet GetVouchList(QueryVouchListFilter filter, ref string errorString)
        {
            return DoOnlineWork(filter.ToString(), ref errorString);
        }

        /// <summary>
        /// 获取寄存单凭证
        /// </summary>
        /// <param name="filter"></param>
        /// <param name="errorString"></param>
        /// <returns></returns>
        public static DataSet GetVouchDetail(QueryVouchFilter filter, ref string errorString)
        {
            return DoOnlineWork(filter.ToString(), ref errorString);
        }


        /// <summary>
        /// 在线寄存操作
        /// </summary>
        /// <param name="xmlString"></param>
        /// <param name="errString"></param>
        /// <returns></returns>
        private static DataSet DoOnlineWork(string xmlString, ref string errString)
        {
            errString = "";
            // The worker is attached to its two static handlers on each call, so the handlers
            // share state only through frmWaiting and objResult.
            BackgroundWorker backgroundWorker = new BackgroundWorker();
            backgroundWorker.DoWork +=
                new DoWorkEventHandler(backgroundWorker_DoWork);
            backgroundWorker.RunWorkerCompleted +=
                new RunWorkerCompletedEventHandler(backgroundWorker_RunWorkerCompleted);
            frmWaiting = new FrmWaitting(UFIDA_Retail_Business_Common.RES_STR_INFO_0025);
            // The worker starts before the dialog is shown; RunWorkerCompleted is raised through
            // the UI thread's message loop, which ShowDialog runs, so Close reaches the shown
            // form.
            backgroundWorker.RunWorkerAsync(xmlString);
            // Blocks this caller until the completion handler closes the form, after which
            // objResult holds the result.
            frmWaiting.ShowDialog();
            // A non-DataSet result is read as an error string; an empty reply gives a null
            // DataSet, so objResult is null and the caller gets null with errString null.
            if (objResult is DataSet)
            {
                errString = string.Empty;
                return objResult as DataSet;
            }
            else
            {
                errString = objResult as string;
                return null;
            }
        }


        /// <summary>
        /// 解析返回的XML内容
        /// </summary>
        /// <param name="text">服务返回的XML内容</param>
        /// <returns></returns>
        private static string HaveError(string text)
        {
            string outString = "";

            try
            {
                XmlDocument doc = new XmlDocument();
                // A reply that is not XML throws here; the exception is logged and an empty string
                // is returned, which the worker treats as "no error".
                doc.LoadXml(text);
                XmlElement root = doc.DocumentElement;
                XmlNode node = root.SelectSingleNode("Error");

                if (node != null)
                {
                    // The Error node's text is Base64 and is decoded as UTF-8 to get the message
                    // shown to the user.
                    byte[] b = Convert.FromBase64String(node.InnerText);
                    outString = System.Text.Encoding.UTF8.GetString(b);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine("解析在线返回串错误！详细：" + ex.Message);
            }
            return outString;
        }

        private static void backgroundWorker_DoWork(object sender,
            DoWorkEventArgs e)
        {
            DataSet ds = null;
            string errString = string.Empty;
            try
            {
                // Runs on the worker thread, so the UI culture is set here before any work that
                // may read localised resources.
                BusinessHelper.SetUICultureInfo();
                string info = e.Argument as string;
                Tracer.WriteLine("寄存查询串：" + info);
                WSOnline wso = new WSOnline();
                string result = wso.GetResult(HandleID, info);
                Tracer.WriteLine("寄存查询结果：" + result);
                // HaveError is only called for a non-empty reply; an empty reply keeps errString
                // empty and leaves ds null.
                if (!String.IsNullOrEmpty(result))
                    errString = HaveError(result);
                if (errString == "")
                {
                    if (!string.IsNullOrEmpty(result))
                    {
                        // Only reached when the reply has no Error node; if decoding throws, the
                        // catch below replaces the result with a generic message.
                        ds = NetworkUtility.DecodeDataSet(result);
                    }
                }
                else
                {
                    Logger.WriteLine("管理端错误提示:" + errString);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                // Any exception, including from the service call or from decoding, becomes the
                // fixed resource message RES_STR_INFO_0017, and the detail goes only to the log.
                errString = UFIDA_Retail_Business_Common.RES_STR_INFO_0017;
            }
            finally
            {
                // e.Result is always set because exceptions are caught above: the DataSet when no
                // error text exists, otherwise the error text.
                if (errString == "")
                {
                    e.Result = ds;
                }
                else
                {
                    e.Result = errString;
                }
            }
        }

        private static void backgroundWorker_RunWorkerCompleted(object sender,
            RunWorkerCompletedEventArgs e)
        {
            // Runs after DoWork finishes; the result is stored before the form is closed, because
            // closing the form lets DoOnlineWork go on and read objResult.
            objResult = e.Result;
            frmWaiting.Close();
        }
    }
}
