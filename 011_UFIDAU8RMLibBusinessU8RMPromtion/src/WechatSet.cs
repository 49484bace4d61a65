/*
 * Saves two kinds of payment-setting records, WechatSet and AlipaySet, together with their store
 * assignments and change notes, and offers helpers for key and certificate files. Both save
 * methods take the operator name and OrgID from the userinfo XML and read each field from the
 * Value attribute of a Row child element of innerxml. They escape text with SqlText and send one
 * SQL batch through DBHelp. A blank fchrId makes the batch insert a record under a new GUID;
 * otherwise it updates that record, and either way it rebuilds the record's store rows with
 * SqlInList and appends a note row. The remaining methods read or write key and certificate files,
 * and readConext and getFileContent feed the save methods.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.EnterpriseServices;
using System.Runtime.InteropServices;

using UFIDA.U8.DRP.Lib.Base.ComPlus;
using UFIDA.Retail.Utility;

namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
   /// <summary>
    /// 参数设置存储设置
    /// </summary>
    [ProgId("U8RM_PromtionNet.WechatSet")]
    [Guid("1C528C06-113C-4B3F-2569-9E77FECB3B28")]
    [ComVisible(true)]
    [Transaction(TransactionOption.Supported)]
    public class WechatSet : U8DRP_ComPlusBase, IWechatSet
	{
        public WechatSet()
        { }

        /// <summary>
        /// Doubles each single quote so the value fits inside a quoted SQL literal; for example,
        /// ab'c becomes ab''c. null is returned unchanged.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? value : value.Replace("'", "''");
        }

        /// <summary>
        /// Normalises a store ID list into a quoted SQL IN list. It accepts a bare list or one
        /// already wrapped in parentheses and quotes, so both a,b and ('a', 'b') become ('a','b').
        /// Each item is trimmed, loses one surrounding pair of quotes, and is then escaped and
        /// requoted. An empty item, as in a,,b, stays as ''.
        /// </summary>
        private static string SqlInList(string value)
        {
            string list = value.Trim();
            if (list.StartsWith("(") && list.EndsWith(")"))
            {
                list = list.Substring(1, list.Length - 2);
            }
            StringBuilder sb = new StringBuilder();
            foreach (string item in list.Split(','))
            {
                string id = item.Trim();
                // The length check keeps a lone quote character from being taken as an opening and
                // closing pair.
                if (id.Length >= 2 && id.StartsWith("'") && id.EndsWith("'"))
                {
                    id = id.Substring(1, id.Length - 2);
                }
                if (sb.Length > 0)
                {
                    sb.Append(',');
                }
                sb.Append('\'').Append(SqlText(id)).Append('\'');
            }
            return "(" + sb.ToString() + ")";
        }

         /// <summary>
        ///  保存
        /// </summary>
        /// <param name="userinfo"></param>
        /// <param name="innerxml"></param>
        /// <param name="strOutXML"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public string WechatSetSave(string userinfo, string innerxml, ref string strOutXML, ref string error)
        { 

            // Inserts or updates one WechatSet record. strOutXML receives the record key, and the
            // return value is always empty. Failures inside the try block are reported only
            // through error.
            XmlDocument xmlDoc1 = new XmlDocument();
            XmlDocument tempDoc = new XmlDocument();
            // userinfo is parsed outside the try block, so malformed user XML throws to the
            // caller.
            tempDoc.LoadXml(userinfo);

            string operatorName = tempDoc.DocumentElement.GetAttribute("name");
            string fchrOrgID = tempDoc.DocumentElement.GetAttribute("OrgID");
            error = "";
            strOutXML = "";

            string fchrWechatCode = "";
            string fchrKey = "";
            string fchrBusinesCode = "";
            string fchrStoreDefineIDs = "";

            string fchrCertificateName = "";
            string fchrCertificate = "";
            string fchrId = "";
            string fchrStoreText = "";
            string strSql = "";
            string fchrStoreDefineIDs0 = "";
            string fchrFilePath = "";
            string fchrEcryKey = "";
            string fintClass = "";
            string Sub_appid = "";
            string Sub_mch_id = "";

            try
            {
                xmlDoc1.LoadXml(innerxml);
                // Each lookup path starts with //, so it searches the whole document rather than
                // only under Head. A missing field element makes the cast result null, and the
                // next GetAttribute throws, which ends the save with the message in error.
                XmlNode node = xmlDoc1.DocumentElement.SelectSingleNode("//Data//Head");
                DBHelp dBHelp = new DBHelp();
                XmlElement node1;
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrWechatCode");
                fchrWechatCode = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrKey");
                fchrKey = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrBusinesCode");
                fchrBusinesCode = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrStoreDefineIDs");
                fchrStoreDefineIDs = node1.GetAttribute("Value");
                // The escaped copy is stored as-is in the fchrStoreDefineIDs column. The raw value
                // is kept for the emptiness checks and for SqlInList, which does its own escaping.
                fchrStoreDefineIDs0 = fchrStoreDefineIDs.Replace("'", "''");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrCertificateName");
                fchrCertificateName = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrCertificate");
                fchrCertificate = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrId");
                fchrId = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrStoreText");
                fchrStoreText = node1.GetAttribute("Value");
                // The encrypted key is computed from the raw key text, before the escaping below,
                // and both the plain and the encrypted forms are saved.
                fchrEcryKey = DESCryptoServiceHelper.Encrypt(fchrKey);

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrFilePath");
                fchrFilePath = node1.GetAttribute("Value");
                // When a file path is supplied, the certificate becomes that file's Base64
                // content, replacing the submitted value. getFileContent gives an empty string if
                // the file does not exist.
                if (fchrFilePath != "")
                {
                    fchrCertificate = getFileContent(fchrFilePath);
                }

                node1 = (XmlElement)node.SelectSingleNode("//Row//fintClass");
                fintClass = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//sub_appid");
                Sub_appid = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//sub_mch_id");
                Sub_mch_id = node1.GetAttribute("Value");

                // Escaping runs only after all values are read and derived, so the encryption and
                // file access above see the original text.
                operatorName = SqlText(operatorName);
                fchrOrgID = SqlText(fchrOrgID);
                fchrWechatCode = SqlText(fchrWechatCode);
                fchrKey = SqlText(fchrKey);
                fchrEcryKey = SqlText(fchrEcryKey);
                fchrBusinesCode = SqlText(fchrBusinesCode);
                fchrCertificateName = SqlText(fchrCertificateName);
                fchrCertificate = SqlText(fchrCertificate);
                fchrId = SqlText(fchrId);
                fchrStoreText = SqlText(fchrStoreText);
                fchrFilePath = SqlText(fchrFilePath);
                fintClass = SqlText(fintClass);
                Sub_appid = SqlText(Sub_appid);
                Sub_mch_id = SqlText(Sub_mch_id);
              
                // An empty fchrId means a new record, and the generated GUID becomes the key used
                // by all three statements.
                if (fchrId == "")
                {
                    Guid g = Guid.NewGuid();
                    fchrId = g.ToString();

                    strSql = " insert into WechatSet ([fchrId] ,fdtmLastModifyTime,[fchrWechatCode] ,[fchrKey],";
                    strSql = strSql + " [fchrEcryKey] ,[fchrBusinesCode] ,[fchrCertificateName],fchrCertificate,fchrStoreDefineIDs ,fchrStoreText,fchrFilePath,fchrCreator,fchrAccountID ,fintClass,sub_appid,sub_mch_id)";
                    strSql = strSql + " select '" + fchrId + "', GETDATE(), '" + fchrWechatCode + "','"
                                     + fchrKey + "','" + fchrEcryKey + "','" + fchrBusinesCode + "','" + fchrCertificateName + "','"
                                    + fchrCertificate + "','" + fchrStoreDefineIDs0 + "','" + fchrStoreText + "','" + fchrFilePath + "','" + operatorName + "','" + fchrOrgID + "','" + fintClass + "','" + Sub_appid + "','" + Sub_mch_id + "'";
                    if (fchrStoreDefineIDs != "")
                    {
                        // Only IDs that exist in StoreDefine get an apply row; unknown IDs are
                        // dropped without error.
                        strSql = strSql + "   insert into WechatSetApply ([fchrId],[fchrStoreDefineID],[fdtmLastModifyTime] ) select '" + fchrId + "',fchrStoreDefineID ,GETDATE() from StoreDefine with(nolock) where fchrStoreDefineID in  " + SqlInList(fchrStoreDefineIDs);
                    }
                    // A note row is written on insert and update alike, so every save adds one
                    // history entry.
                    strSql = strSql + " insert into WechatSetNote ([fchrId] ,[fchrOperatorName] ,\t[fdtmLastModifyTime] ,\t[fchrWechatCode] ,[fchrKey],[fchrBusinesCode],[fchrCertificateName])  SELECT '"
                         + fchrId + "','" + operatorName + "',GETDATE(), '" + fchrWechatCode + "','"
                                    + fchrKey + "','" + fchrBusinesCode + "','" + fchrCertificateName + "'";

                }
                else
                {

                    // If no WechatSet row has this fchrId, the update changes nothing, yet the
                    // apply and note statements after it still run.
                    strSql = " update WechatSet set fdtmLastModifyTime=GETDATE(),fchrWechatCode= '" + fchrWechatCode + "',[fchrKey]= '" + fchrKey + "',fchrEcryKey='" + fchrEcryKey + "',[fchrBusinesCode]= '"
                                   + fchrBusinesCode + "',[fchrCertificateName]= '" + fchrCertificateName + "',fchrStoreDefineIDs= '" + fchrStoreDefineIDs0 + "',fchrStoreText= '" + fchrStoreText + "'"
                                   + ",fchrFilePath= '" + fchrFilePath + "',fintClass= '" + fintClass + "'"
                                   + ",sub_appid= '" + Sub_appid + "',sub_mch_id= '" + Sub_mch_id + "'";
                    // The stored certificate is kept unless a new file was read or the certificate
                    // name is blank. A blank name with no file writes the submitted certificate
                    // text, which may be empty.
                    if (fchrFilePath != "" || fchrCertificateName == "")
                    {
                        strSql = strSql + "  ,fchrCertificate= '" + fchrCertificate + "'";
                    }
                     strSql = strSql+"  where fchrId='" + fchrId + "'";
                    // Store assignments are replaced, not merged: all apply rows for the record
                    // are deleted and then rebuilt from the current list, so an empty list leaves
                    // none.
                    strSql = strSql + "delete from WechatSetApply where  fchrId='" + fchrId + "'";
                    
                    if (fchrStoreDefineIDs != "")
                    {
                        strSql = strSql + " insert into WechatSetApply ([fchrId],[fchrStoreDefineID],[fdtmLastModifyTime] ) select '" + fchrId + "',fchrStoreDefineID ,GETDATE() from StoreDefine with(nolock) where fchrStoreDefineID in " + SqlInList(fchrStoreDefineIDs);
                    }
                    strSql = strSql + " insert into WechatSetNote ([fchrId] ,[fchrOperatorName] ,\t[fdtmLastModifyTime] ,\t[fchrWechatCode] ,[fchrKey],[fchrBusinesCode],[fchrCertificateName])  SELECT '"
                         + fchrId + "','" + operatorName + "',GETDATE(), '" + fchrWechatCode + "','"
                                    + fchrKey + "','" + fchrBusinesCode + "','" + fchrCertificateName + "'";

                }

                // All statements run in one call, in the order built above.
                dBHelp.ExecBackNonQuery(strSql, userinfo);

                // The key returned is either the new GUID or the submitted fchrId after quote
                // escaping.
                strOutXML = "<Data PrimaryKey='" + fchrId + "'/>";

            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return "";
        }
        //读取文件目录的公钥与私钥文件
        public string readFile(string appPath, string exefile)
        {
            // Looks for two fixed key file names in appPath and returns a Date element. Each key
            // attribute appears only when its file exists, with the key body flattened by
            // readConext. Both path arguments are echoed back unchanged.
            string privateKeyfileName = appPath + @"\rsa_private_key.pem";
            string publicKeyfileName = appPath + @"\rsa_public_key.pem";
            string strResult = "<Date ";
            string custKeyContn = "";
            string OpenKeycontn = "";

            if (File.Exists(privateKeyfileName))
            {
                custKeyContn = readConext(privateKeyfileName, "BEGIN RSA PRIVATE KEY", "END RSA PRIVATE KEY");
                strResult = strResult + " fchrCustmEcryKey='" + custKeyContn + "' ";
            }
            if (File.Exists(publicKeyfileName))
            {
                OpenKeycontn = readConext(publicKeyfileName, "BEGIN PUBLIC KEY", "END PUBLIC KEY");
                strResult = strResult + " fchrCustmOpenKey='" + OpenKeycontn + "' ";
            }
            strResult = strResult + " fchrFilePath='" + appPath + "' ";
            strResult = strResult + " fchrexeFilePath='" + exefile + "' ";
            strResult = strResult + "></Date>";
            return strResult;
        }

        //读取文件中的字符
        public string readConext(string fileName, string ContenBeginkey, string ContenEndkey)
        {
            // Returns the file's text with every line that contains either marker dropped and the
            // remaining lines joined with no separator. For a PEM file with a header, two body
            // lines and a footer, the result is the two body lines run together. The file must
            // exist, or FileStream throws.
            Stream myStream = new FileStream(fileName, FileMode.Open);
            StreamReader sr = new StreamReader(myStream);
            string allKeyContn = "";
            string strLineConn = "";
            while (!sr.EndOfStream)
            {
                strLineConn = sr.ReadLine();
                // A line is kept only when neither marker occurs anywhere in it.
                if (strLineConn.IndexOf(ContenBeginkey) <= -1 && strLineConn.IndexOf(ContenEndkey) <= -1)
                {
                    strLineConn = strLineConn.Replace("\r", "");
                    strLineConn = strLineConn.Replace("\n", "");

                    allKeyContn = allKeyContn + strLineConn;
                }
            }
            myStream.Close();
            sr.Close();
            return allKeyContn;
        }

        //生成文件
        public Boolean buildFile(string strContent, string filepath)
        {
            // Writes strContent plus a line break to filepath in the system default encoding and
            // reports whether the write call succeeded.
            Boolean flag = false;

            // Deleting first matters because OpenOrCreate does not truncate, so shorter content
            // would otherwise leave the old file's tail behind.
            if (File.Exists(filepath))
            {
                File.Delete(filepath);
            }

            Stream myStream = new FileStream(filepath, FileMode.OpenOrCreate);
            StreamWriter sw = new StreamWriter(myStream, Encoding.Default);//指定文本编码
            try
            {
                sw.WriteLine(strContent);
                // flag is set only after WriteLine returns; an exception there is swallowed and
                // false is returned.
                flag = true;
            }
            catch (Exception)
            {

            }
            sw.Close();
            myStream.Close();
            return flag;

        }
          /// <summary>
        /// 参数存储设置 支付宝信息
        /// </summary>
        /// <param name="userinfo"></param>
        /// <param name="innerxml"></param>
        /// <param name="strOutXML"></param>
        /// <param name="error"></param>
        /// <returns></returns>
        public string AlipaySetSave(string userinfo, string innerxml, ref string strOutXML, ref string error)
        {

      
            // Inserts or updates one AlipaySet record along the same path as WechatSetSave. It
            // uses AlipayApply for store rows and AlipaySetNote for history, and returns the key
            // in strOutXML and an empty string.
            XmlDocument xmlDoc1 = new XmlDocument();
            XmlDocument tempDoc = new XmlDocument();
            tempDoc.LoadXml(userinfo);
            string operatorName = tempDoc.DocumentElement.GetAttribute("name");
            string fchrOrgID = tempDoc.DocumentElement.GetAttribute("OrgID");
            error = "";
            strOutXML = "";

            string fchrAppID = "";
            string fchrPID = "";
            string fchrAlipayOpenKey = "";
            string fchrStoreDefineIDs = "";
            string fchrCustmEcryKey = "";
            string fchrId = "";
            string fchrStoreText = "";
            string strSql = "";
            string fchrStoreDefineIDs0 = "";

            string fchrOpenKeyName = "";
            string fchrOpenKeyFilePath = "";
            string fchrEcryKeyName = "";
            string fchrEcryKeyFilePath = "";
            string fchrCustmOpenKey = "";
            string fintSignType = "0";

            try
            {
                xmlDoc1.LoadXml(innerxml);
                XmlNode node = xmlDoc1.DocumentElement.SelectSingleNode("//Data//Head");
                DBHelp dBHelp = new DBHelp();
                XmlElement node1;
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrAppID");
                fchrAppID = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrPID");
                fchrPID = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrAlipayOpenKey");
                fchrAlipayOpenKey = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrStoreDefineIDs");
                fchrStoreDefineIDs = node1.GetAttribute("Value");
                fchrStoreDefineIDs0 = fchrStoreDefineIDs.Replace("'", "''");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrId");
                fchrId = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrStoreText");
                fchrStoreText = node1.GetAttribute("Value");


                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrFilePath");
                string fchrFilePath = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrOpenKeyName");
                fchrOpenKeyName = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrOpenKeyFilePath");
                fchrOpenKeyFilePath = node1.GetAttribute("Value");
                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrEcryKeyName");
                fchrEcryKeyName = node1.GetAttribute("Value");


                node1 = (XmlElement)node.SelectSingleNode("//Row//fintSignType");
                // GetAttribute returns an empty string when the Value attribute is absent, which
                // replaces the "0" default.
                fintSignType = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrEcryKeyFilePath");
                fchrEcryKeyFilePath = node1.GetAttribute("Value");

                // Key text comes only from the given files, read with the raw paths before
                // escaping. With no path it stays empty, and the update below writes that empty
                // text over the stored key.
                if (fchrEcryKeyFilePath != "")
                {
                    fchrCustmEcryKey = readConext(fchrEcryKeyFilePath, "BEGIN RSA PRIVATE KEY", "END RSA PRIVATE KEY");
                }

                if (fchrOpenKeyFilePath != "")
                {
                    fchrCustmOpenKey = readConext(fchrOpenKeyFilePath, "BEGIN PUBLIC KEY", "END PUBLIC KEY");
                }

                operatorName = SqlText(operatorName);
                fchrOrgID = SqlText(fchrOrgID);
                fchrAppID = SqlText(fchrAppID);
                fchrPID = SqlText(fchrPID);
                fchrAlipayOpenKey = SqlText(fchrAlipayOpenKey);
                fchrId = SqlText(fchrId);
                fchrStoreText = SqlText(fchrStoreText);
                fchrOpenKeyName = SqlText(fchrOpenKeyName);
                fchrOpenKeyFilePath = SqlText(fchrOpenKeyFilePath);
                fchrEcryKeyName = SqlText(fchrEcryKeyName);
                fchrEcryKeyFilePath = SqlText(fchrEcryKeyFilePath);
                fintSignType = SqlText(fintSignType);
                fchrCustmEcryKey = SqlText(fchrCustmEcryKey);
                fchrCustmOpenKey = SqlText(fchrCustmOpenKey);

                if (fchrId == "")
                {
                    Guid g = Guid.NewGuid();
                    fchrId = g.ToString();

                    strSql = " insert into AlipaySet ([fchrId] ,fdtmLastModifyTime,[fchrAppID] ,[fchrPID],";
                    strSql = strSql + " [fchrAlipayOpenKey] ,[fchrStoreDefineIDs] ,[fchrCustmEcryKey],fchrCustmOpenKey,fchrStoreText,fchrAccountID ,fchrCreator ,fchrOpenKeyName,fchrOpenKeyFilePath,fchrEcryKeyName,fchrEcryKeyFilePath,fintSignType)";
                    strSql = strSql + " select '" + fchrId + "', GETDATE(), '" + fchrAppID + "','"
                                     + fchrPID + "','" + fchrAlipayOpenKey + "','" + fchrStoreDefineIDs0 + "','"
                                    + fchrCustmEcryKey + "','" + fchrCustmOpenKey + "','" + fchrStoreText + "','" + fchrOrgID + "','" + operatorName + "','" + fchrOpenKeyName + "','" + fchrOpenKeyFilePath + "'"
                                    + ",'" + fchrEcryKeyName + "','" + fchrEcryKeyFilePath + "','" + fintSignType + "'";
                    if (fchrStoreDefineIDs != "")
                    {
                        strSql = strSql + "   insert into AlipayApply  ([fchrId],[fchrStoreDefineID],[fdtmLastModifyTime] ) select '" + fchrId + "',fchrStoreDefineID ,GETDATE() from StoreDefine with(nolock) where fchrStoreDefineID in  " + SqlInList(fchrStoreDefineIDs);
                    }
                    strSql = strSql + " insert into AlipaySetNote ([fchrId] ,[fchrOperatorName] ,\t[fdtmLastModifyTime] ,[fchrAppID] ,[fchrPID],[fchrAlipayOpenKey] ,[fchrCustmEcryKey],fchrCustmOpenKey)  SELECT '"
                         + fchrId + "','" + operatorName + "',GETDATE(), '" + fchrAppID + "','"
                                    + fchrPID + "','" + fchrAlipayOpenKey + "','" + fchrCustmEcryKey + "','" + fchrCustmOpenKey + "'";

                }
                else
                {

                    strSql = " update AlipaySet set fdtmLastModifyTime=GETDATE(),fchrAppID= '" + fchrAppID + "',[fchrPID]= '" + fchrPID + "',[fchrAlipayOpenKey]= '"
                                   + fchrAlipayOpenKey + "',[fchrCustmEcryKey]= '" + fchrCustmEcryKey + "',fchrStoreDefineIDs= '" + fchrStoreDefineIDs0 + "',fchrStoreText= '" + fchrStoreText + "'"
                                   + ",fchrCustmOpenKey= '" + fchrCustmOpenKey + "',fintSignType= '" + fintSignType + "'";
                    // Unlike the key text and sign type, the file names and paths are overwritten
                    // only when non-empty, so blank fields keep their stored values.
                    if (fchrOpenKeyName != "")
                    {
                        strSql = strSql + ",fchrOpenKeyName= '" + fchrOpenKeyName + "'";
                    }
                    if (fchrOpenKeyFilePath != "")
                    {
                        strSql = strSql + ",fchrOpenKeyFilePath= '" + fchrOpenKeyFilePath + "'";
                    }
                    if (fchrEcryKeyName != "")
                    {
                        strSql = strSql + ",fchrEcryKeyName= '" + fchrEcryKeyName + "'";
                    }
                    if (fchrEcryKeyFilePath != "")
                    {
                        strSql = strSql + ",fchrEcryKeyFilePath= '" + fchrEcryKeyFilePath + "'";
                    }
                    strSql = strSql + "  where fchrId='" + fchrId + "'";
                    // As in WechatSetSave, the apply rows are deleted and rebuilt from the current
                    // list, and a missing fchrId row still gets apply and note inserts.
                    strSql = strSql + "delete from AlipayApply where  fchrId='" + fchrId + "'";
                    
                    if (fchrStoreDefineIDs != "")
                    {
                        strSql = strSql + " insert into AlipayApply ([fchrId],[fchrStoreDefineID],[fdtmLastModifyTime] ) select '" + fchrId + "',fchrStoreDefineID ,GETDATE() from StoreDefine with(nolock) where fchrStoreDefineID in " + SqlInList(fchrStoreDefineIDs);
                    }
                    strSql = strSql + " insert into AlipaySetNote ([fchrId] ,[fchrOperatorName] ,\t[fdtmLastModifyTime] ,[fchrAppID] ,[fchrPID],[fchrAlipayOpenKey] ,[fchrCustmEcryKey],fchrCustmOpenKey)  SELECT '" + fchrId + "','" + operatorName + "',GETDATE(), '" + fchrAppID + "','" + fchrPID + "','" + fchrAlipayOpenKey + "','" + fchrCustmEcryKey + "','" + fchrCustmOpenKey + "'";

                }

                dBHelp.ExecBackNonQuery(strSql, userinfo);

                strOutXML = "<Data PrimaryKey='" + fchrId + "'/>";

            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return "";
        }
        //检查证书是否存在，不存在则生成
        public string WechatCheckkeyFile(string userinfo, string innerxml, ref string strOutXML, ref string error)
        {

            // Writes the Base64-decoded certificate to fchrFilePath only when no file exists
            // there. An existing file is left as it is, even if its content differs. Invalid
            // Base64 or an unwritable path ends in error, and strOutXML is always left empty.
            XmlDocument xmlDoc1 = new XmlDocument();
            error = "";
            strOutXML = "";

            try
            {
                xmlDoc1.LoadXml(innerxml);
                XmlNode node = xmlDoc1.DocumentElement.SelectSingleNode("//Data//Head");
                XmlElement node1 = (XmlElement)node.SelectSingleNode("//Row//fchrCertificate");
                string fchrCertificate = node1.GetAttribute("Value");

                node1 = (XmlElement)node.SelectSingleNode("//Row//fchrFilePath");

                string filename = node1.GetAttribute("Value");

                if (!File.Exists(filename))
                {
                    FileInfo fso = new FileInfo(filename);

                    // Decoding happens before the file is opened, so bad Base64 leaves no empty
                    // file behind.
                    byte[] binContent = Convert.FromBase64String(fchrCertificate);

                    FileStream up = fso.OpenWrite();

                    up.Write(binContent, 0, binContent.Length);

                    up.Close();

                }

            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return "";
        }

        //读取文件
        public string getFileContent(string path)
        {
            // Returns the whole file as a Base64 string, or an empty string when the file is
            // missing or the read throws. This is the inverse of the decoding in
            // WechatCheckkeyFile.
            string fileContent = "";
            if (!File.Exists(path))
            {
                return "";
            }
            FileInfo fso = new FileInfo(path);                  //path,文件位置,上载是字符串格式的
            FileStream fss = fso.OpenRead();
            try
            {
                byte[] filebyte = new byte[fss.Length];
                // The buffer is sized to the file length and filled by one Read call.
                fss.Read(filebyte, 0, Convert.ToInt32(fss.Length));
                fileContent = Convert.ToBase64String(filebyte);
            }
            catch (Exception)
            {
            }
            fss.Close();

            return fileContent;
        }
    }
}
