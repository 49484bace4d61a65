/*
 * Sends change-number (提货券) queries and write-backs to the online store web service, and decodes
 * its replies. Each public operation first checks connectivity with BusinessHelper.IsConnecttion.
 * It then builds a <data> XML string of <Filter>/<MyFilter> elements and logs it. Next it passes
 * the string to DoOnlineWork, which DES-encrypts it and calls WSOnline.GetResult under the
 * "ChangeNo" handle. HaveError extracts the Base64 Error and ResultSet nodes from the reply.
 * Failures come back through the ref errorString, either as the message text or as one of the
 * WSOnlineAgent messages; caught exceptions are logged first. The only state shared among the
 * static methods is the constant handle.
 */
using System;
using System.Text;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;
using System.Data;
using System.IO;
using UFIDA.Retail.WebServiceAgent.Online;
using UFIDA.Retail.WebServiceAgent;
namespace UFIDA.Retail.Business.Common
{
    public class ChangeNoOnlineOperator
    {
        #region 在线提货券相关
        /// <summary>
        /// Handle name sent with every GetResult call, so the service routes these requests to its
        /// change-number processing.
        /// </summary>
        private const string handleID = "ChangeNo";
        /// <summary>
        /// 校验在线提货券返回的结里是否有错
        /// </summary>
        /// <param name="text">返回串</param>
        /// <param name="resultSet">返回的结果集</param>
        /// <returns>返回错误</returns>
        public static string HaveError(string text, ref string resultSet)
        {
            // Returns the decoded Error text, or "" when the reply has no Error node. A ResultSet
            // node, if present, is written to resultSet, and resultSet is left as it was when the
            // node is missing.
            string errorString = "";
            try
            {
                XmlDocument doc = new XmlDocument();
                // Clearing the resolver stops LoadXml from fetching external DTDs or entities
                // named in the reply.
                doc.XmlResolver = null;
                doc.LoadXml(text);
                XmlElement root = doc.DocumentElement;

                XmlNode node = root.SelectSingleNode("Error");
                if (node != null)
                {
                    // Both nodes carry Base64 text that is decoded as UTF-8. Invalid Base64 throws
                    // and ends up in the catch below.
                    byte[] bs = Convert.FromBase64String(node.InnerText);
                    errorString = System.Text.Encoding.UTF8.GetString(bs);
                }

                node = root.SelectSingleNode("ResultSet");
                if (node != null)
                {
                    byte[] bs = Convert.FromBase64String(node.InnerText);
                    resultSet = System.Text.Encoding.UTF8.GetString(bs);
                }
                doc = null;
            }
            catch (System.Exception )
            {
                // A reply that is not valid XML or not valid Base64 is only logged. The method
                // then returns "", or whatever error text was decoded before the failure, so
                // callers see no error in the first case.
                Logger.WriteLine("解析在线提货券的返回串错误！详细："+text);
            }
            
            return errorString;
        }

        /// <summary>
        /// 在线 提货券查询
        /// </summary>
        /// <param name="fchrStoreDefineID">门店ID</param>
        /// <param name="fdtmUsedDate">提货日期</param>
        /// <param name="fchrChangeNo">提货券号</param>
        /// <param name="errorString">返回错误信息</param>
        /// <returns>返回分组信息</returns>
        public static DataSet OnlineQueryGroup(string fchrStoreDefineID, DateTime fdtmUsedDate, string fchrChangeNo, ref string errorString)
        {
            // Returns null when the change number is empty, when the connection fails, when the
            // service reports an error, or when an exception occurs, and errorString says which.
            // It also returns null when the reply is empty.
            DataSet ds = null;
            bool result = false;
            string resultSet = "";
            try
            {
                // Only the empty string is rejected here; a null change number goes on into the
                // request.
                if (fchrChangeNo == string.Empty)
                {
                    errorString = "提货券号为空!";
                    return ds;
                }
                result = BusinessHelper.IsConnecttion();
                if (!result)
                {
                    errorString = WSOnlineAgent.DisConnectMsg;
                    return ds;
                }
                StringBuilder filterString = new StringBuilder();
                filterString.Append("<data><Filter> ");
                // The enum name, not its number, goes into Value.
                filterString.AppendFormat("<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", ChangeNoOperationType.Query.ToString());

                filterString.AppendFormat("<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrStoreDefineID);

                // The date is written with DateTime's default formatting, so its text follows the
                // current culture.
                filterString.AppendFormat("<MyFilter Field=\"fdtmUsedDate\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fdtmUsedDate);

                filterString.AppendFormat("<MyFilter Field=\"fchrChangeNo\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrChangeNo);

                filterString.Append("</Filter></data>  ");
                string xmlString = filterString.ToString();
                Logger.WriteLine(xmlString);
                // errorString is a ref parameter and is not cleared here. If the caller passes in
                // a non-empty value, the method stops before anything is sent.
                if (!string.IsNullOrEmpty(errorString))
                {
                    return ds;
                }
                ///
                /// 在线处理串
                /// 
                resultSet = DoOnlineWork(xmlString, ref errorString);
                // DoOnlineWork has already set errorString from the reply's Error node, or set
                // WSOnlineAgent.ExceptionMsg when the call threw.
                if (!string.IsNullOrEmpty(errorString))
                {
                    return ds;
                }
                if (!string.IsNullOrEmpty(resultSet))
                {
                    // The whole raw reply string returned by DoOnlineWork is handed to
                    // NetworkUtility.DecodeDataSet.
                    ds = NetworkUtility.DecodeDataSet(resultSet);
                }

                ///
                /// 
                /// 返回设置结果
                ///
                return ds;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                errorString = WSOnlineAgent.AlertMsg;
                return ds;
            }
        }



        /// <summary>
        /// 在线的提货券回写
        /// </summary>
        /// <param name="type">操作类型</param>
        /// <param name="dtUsed">提货券数据</param>
        /// <param name="errorString">返回信息</param>
        /// <returns>返回设置结果</returns>
        public static bool OnlineSetChangeNo(ChangeNoOperationType type, DataTable dtUsed,  ref string errorString)
        {
            // Takes every per-voucher value from the rows of dtUsed. It returns true when the
            // service reply carries no error.
            bool result = false;
            bool canConnectOnline = false;
            string resultSet = "";
            string tmpChangeNo = "";
            try
            {
                canConnectOnline = BusinessHelper.IsConnecttion();
                if (!canConnectOnline)
                {
                    errorString = WSOnlineAgent.DisConnectMsg;
                    return result;
                }
                ///
                /// 构造联机请求串
                /// 
                StringBuilder filterString = new StringBuilder();
                filterString.Append("<data>");
                // Each row with a non-empty fchrChangeNo adds one <Filter>, and rows with an empty
                // change number are skipped. If no row qualifies, "<data></data>" is still sent.
                foreach (DataRow usedRow in dtUsed.Rows)
                {
                    tmpChangeNo = Tools.GetStringColumnValue(usedRow["fchrChangeNo"]);
                    if (tmpChangeNo != string.Empty)
                    {
                        filterString.AppendFormat("<Filter> <MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", type.ToString());
                        filterString.AppendFormat("<MyFilter Field=\"fdtmUsedDate\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", usedRow["fdtmUsedDate"]);
                        filterString.AppendFormat("<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", usedRow["fchrStoreDefineID"]);
                        filterString.AppendFormat("<MyFilter Field=\"fchrInOutVouchID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", usedRow["fchrInOutVouchID"]);
                        // This overload always sends an empty fchrCode.
                        filterString.AppendFormat("<MyFilter Field=\"fchrCode\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", "");
                        filterString.AppendFormat("<MyFilter Field=\"fchrGroupID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", usedRow["fchrGroupID"]);
                        filterString.AppendFormat("<MyFilter Field=\"fchrChangeNo\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> ", usedRow["fchrChangeNo"]);
                        // Each filter carries the UI culture system parameter as Language.
                        filterString.AppendFormat("<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/></Filter>",Tools.GetStringSysPara("UICultureName"));
                
                    }
                
                }
                filterString.Append("</data>  ");
                string xmlString = filterString.ToString();
                Logger.WriteLine(xmlString);
                // A non-empty errorString passed in by the caller ends the call here, returning
                // false without contacting the service.
                if (!string.IsNullOrEmpty(errorString))
                {
                    return result;
                }
                ///
                /// 在线处理串
                /// 
                resultSet = DoOnlineWork(xmlString, ref errorString);
                // Success depends only on errorString being empty after DoOnlineWork, and the
                // reply content is not inspected. An unparsable reply therefore also counts as
                // success, because HaveError returns "".
                result = true;
                if (!string.IsNullOrEmpty(errorString))
                {
                    result = false;
                }

                ///
                /// 
                /// 返回设置结果
                ///
                return result;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                errorString = WSOnlineAgent.AlertMsg;
                return result;
            }
        }



        /// <summary>
        /// 在线的提货券回写
        /// </summary>
        /// <param name="type">操作类型</param>
        /// <param name="fdtmUsedDate">提货日期</param>
        /// <param name="fchrStoreDefineID">门店ID</param>
        /// <param name="fchrInOutVouchID">操作单据号</param>
        /// <param name="fchrCode">操作单据编码</param>
        /// <param name="dtUsed">提货券数据</param>
        /// <param name="errorString">返回信息</param>
        /// <returns>返回设置结果</returns>
        public static bool OnlineSetChangeNo(ChangeNoOperationType type, DateTime fdtmUsedDate, string fchrStoreDefineID, string fchrInOutVouchID, string fchrCode, DataTable dtUsed, ref string errorString)
        {
            // Same as the row-based overload, except that the date, store, voucher ID and code
            // come from the parameters for all rows. Only the group ID and change number are read
            // from each row.
            bool result = false;
            bool canConnectOnline = false;
            string resultSet = "";
            string hasProg = "";
            string tmpChangeNo = "";
            try
            {
                canConnectOnline = BusinessHelper.IsConnecttion();
                if (!canConnectOnline)
                {
                    errorString = WSOnlineAgent.DisConnectMsg;
                    return result;
                }
                ///
                /// 构造联机请求串
                /// 
                StringBuilder filterString = new StringBuilder();
                filterString.Append("<data>");
                foreach (DataRow usedRow in dtUsed.Rows)
                {
                    tmpChangeNo = Tools.GetStringColumnValue(usedRow["fchrChangeNo"]);
                    if (tmpChangeNo != string.Empty)
                    {
                        // hasProg holds the change numbers already sent, separated by commas. A
                        // row is skipped when its number already occurs anywhere in that text.
                        // Example: after "A1" is added, hasProg is "A1,", so a second "A1" row
                        // adds no filter.
                        if (hasProg.IndexOf(tmpChangeNo) == -1)
                        {
                            filterString.AppendFormat("<Filter> <MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", type.ToString());
                            filterString.AppendFormat("<MyFilter Field=\"fdtmUsedDate\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fdtmUsedDate);
                            filterString.AppendFormat("<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrStoreDefineID);
                            filterString.AppendFormat("<MyFilter Field=\"fchrInOutVouchID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrInOutVouchID);
                            filterString.AppendFormat("<MyFilter Field=\"fchrCode\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrCode);
                            filterString.AppendFormat("<MyFilter Field=\"fchrGroupID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", Tools.GetStringColumnValue(usedRow["fchrGroupID"]));
                            filterString.AppendFormat("<MyFilter Field=\"fchrChangeNo\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/> ", tmpChangeNo);
                            filterString.AppendFormat("<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/></Filter>", Tools.GetStringSysPara("UICultureName"));
                            hasProg = hasProg + tmpChangeNo + ",";
                        }
                    }
                }
                filterString.Append("</data>  ");
                string xmlString = filterString.ToString();
                Logger.WriteLine(xmlString);
                if (!string.IsNullOrEmpty(errorString))
                {
                    return result;
                }
                ///
                /// 在线处理串
                /// 
                resultSet = DoOnlineWork(xmlString, ref errorString);
                result = true;
                if (!string.IsNullOrEmpty(errorString))
                {
                    result = false;
                }

                ///
                /// 
                /// 返回设置结果
                ///
                return result;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                errorString = WSOnlineAgent.AlertMsg;
                return result;
            }
        }


        /// <summary>
        /// 在线的提货券回写
        /// </summary>
        /// <param name="type">操作类型</param>
        /// <param name="fdtmUsedDate">提货日期</param>
        /// <param name="fchrStoreDefineID">门店ID</param>
        /// <param name="fchrInOutVouchID">操作单据号</param>
        /// <param name="fchrCode">操作单据号</param>
        /// <param name="fchrGroupID">分组ID</param>
        /// <param name="fchrChangeNo">提货券号</param>
        /// <param name="errorString">返回信息</param>
        /// <returns>返回设置结果</returns>
        public static bool OnlineSetChangeNo(ChangeNoOperationType type, DateTime fdtmUsedDate, string fchrStoreDefineID, string fchrInOutVouchID, string fchrCode, string fchrGroupID, string fchrChangeNo, ref string errorString)
        {
            // Sends a single filter for one change number and reports success when the reply has
            // no error.
            bool result = false;
            bool canConnectOnline = false;
            string resultSet = "";
            try
            {
                // Only the empty string is rejected; null gets past this check and the connection
                // check.
                if (fchrChangeNo == string.Empty)
                {
                    errorString = "提货券号为空!";
                    return result;
                }
                canConnectOnline = BusinessHelper.IsConnecttion();
                if (!canConnectOnline)
                {
                    errorString = WSOnlineAgent.DisConnectMsg;
                    return result;
                }
                ///
                /// 构造联机请求串
                /// 
                StringBuilder filterString = new StringBuilder();
                filterString.Append("<data><Filter> ");
                filterString.AppendFormat("<MyFilter Field=\"fintType\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", type.ToString());
                filterString.AppendFormat("<MyFilter Field=\"fdtmUsedDate\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fdtmUsedDate);
                filterString.AppendFormat("<MyFilter Field=\"fchrStoreDefineID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrStoreDefineID);
                filterString.AppendFormat("<MyFilter Field=\"fchrInOutVouchID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrInOutVouchID);
                filterString.AppendFormat("<MyFilter Field=\"fchrCode\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrCode);
                filterString.AppendFormat("<MyFilter Field=\"fchrGroupID\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrGroupID);
                filterString.AppendFormat("<MyFilter Field=\"fchrChangeNo\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", fchrChangeNo);
                filterString.AppendFormat("<MyFilter Field=\"Language\" Expression=\"=\" LMark=\"\" Value=\"{0}\" RMark=\"\"/>", Tools.GetStringSysPara("UICultureName"));
                filterString.Append("</Filter></data>  ");
                string xmlString = filterString.ToString();
                Logger.WriteLine(xmlString);
                if (!string.IsNullOrEmpty(errorString))
                {
                    return result;
                }
                ///
                /// 在线处理串
                /// 
                resultSet = DoOnlineWork(xmlString, ref errorString);
                result = true;
                if (!string.IsNullOrEmpty(errorString))
                {
                    result = false;
                }

                ///
                /// 
                /// 返回设置结果
                ///
                return result;
            }
            catch (System.Exception ex)
            {
                Logger.WriteLine(ex.ToString());
                errorString = WSOnlineAgent.AlertMsg;
                return result;
            }
        }

      
     


        #region 底层函数
        /// <summary>
        /// 按XX模块对照参数名执行联机处理串
        /// </summary>
        /// <param name="xmlString">操作串</param>
        /// <param name="errString">出错信息</param>
        /// <returns>在线处理后返回的结果集</returns>
        public static string DoOnlineWork(string xmlString, ref string errString)
        {
            // errString is reset first, so callers of DoOnlineWork never see a value left over
            // from earlier.
            errString = "";
            string doc = "";
            string errorString = "";
            DataSet ds = null;
            string resultSet = "";
            try
            {
                // The request travels DES-encrypted through DESCryptoServiceHelper, and the reply
                // is read as plain XML by HaveError.
                xmlString = DESCryptoServiceHelper.Encrypt(xmlString);
                ///
                /// Web Service服务
                /// 
                OnlineStoreWS ws = new WSOnline();
                doc=ws.GetResult(handleID, xmlString);
                
                
                // An empty or null reply skips error parsing and leaves errString as "".
                if (!string.IsNullOrEmpty(doc)) errString = HaveError(doc, ref resultSet);
                // Returns the raw reply, not the decoded ResultSet. Callers that need a DataSet
                // decode this whole string themselves.
                return doc;
            }
            catch (Exception e)
            {
                // Only the exception message is logged, and the caller gets the generic
                // WSOnlineAgent.ExceptionMsg and an empty reply.
                Logger.WriteLine(e.Message);
                errString = WSOnlineAgent.ExceptionMsg;
            }
            return "";

        }
        
        /// <summary>
        /// 返回在线的结果集
        /// </summary>
        /// <param name="text">原始串</param>
        /// <returns>返回DataSet</returns>
        private static DataSet DecodeDataSet(string text)
        {
            // Decrypts the inner text of the root's first child and loads it as DataSet XML. A
            // root with no children yields an empty DataSet. Parse and decrypt errors are not
            // caught here.
            DataSet ds = new DataSet();
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml(text);
            if (doc.DocumentElement.ChildNodes.Count == 0)
            {
                doc = null;
                return ds;
            }
            string strXML = doc.DocumentElement.ChildNodes[0].InnerText;
            string decryptString = DESCryptoServiceHelper.Decrypt(strXML);
            ds.ReadXml(new StringReader(decryptString));
            return ds;
        }
        #endregion

        #endregion


    }
}
