/*
 * Turns license data into feature flags on the shared server configuration. Two public entry
 * points build a table of license counts keyed by module code: one parses the Model and Right
 * attributes of an XML string, the other queries each code through the license component. Both
 * pass that table to the private worker. The worker counts the stores in use and reads the trade
 * parameter to choose which code's count is the store limit. It then sets the flags, updates two
 * groups of data-item rows to match them and saves the configuration. Most failures come back
 * through the out string.
 */
using System;
using System.Collections;
using System.Text;
using System.Xml;
using System.Data.SqlClient;
using UFIDA.U8.DRP.Lib.Business;

namespace UFIDA.Retail.DataExchange
{
    public class LicenseInfo
    {
        /// <summary>
        /// Returns true only when the scalar result is null, so any statement whose first result
        /// cell has a value counts as a failure. The timeout is 1800 seconds.
        /// </summary>
        private static bool ExecuteSql(string strConn, string strSql)
        {
            bool bSqlSuccessed = true;
            using (SqlConnection conn = new SqlConnection(strConn))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand(strSql, conn))
                {
                    cmd.CommandTimeout = 1800;
                    Object retObject = cmd.ExecuteScalar();
                    if (retObject != null)
                        bSqlSuccessed = false;
                }
                conn.Close();
            }
            return bSqlSuccessed;
        }

        /// <summary>
        /// Worker shared by both public overloads. For example, if htLicense["UP"] is "5", the
        /// trade is UP and 3 stores are in use, then maxStore is 5 and CanCDXS is true.
        /// </summary>
        private static void ReadLicenseInfo(Hashtable htLicense, out string strError)
        {
            strError = string.Empty;
            string strSQL;
            string strTrade = string.Empty;
            int currentStore = 0;
            int maxStore = 0;
            ServerConfig oConfig = ServerConfig.GetConfigObject();

            ServerConfig.GetConfigObject();
            try
            {
                string strConn = oConfig.GetBackConnectionString();
                using (SqlConnection backConn = new SqlConnection(strConn))
                {
                    backConn.Open();
                    strSQL = "SELECT Count(*) FROM StoreDefine WITH (NOLOCK) WHERE fbitUsed=1";
                    using (SqlCommand cmd = new SqlCommand(strSQL, backConn))
                        currentStore = Convert.ToInt32(cmd.ExecuteScalar());

                    // Maps stored values '0' to '3' onto trade keys. Any other value, or a missing
                    // row, leaves strTrade empty.
                    strSQL = "SELECT (CASE fchrValue WHEN '0' THEN 'UJ' WHEN '1' THEN 'UP' WHEN '2' THEN 'UL' WHEN '3' THEN 'UN' ELSE '' END ) AS trade From U8DRP_EntData.dbo.sys_UserPara WITH (NOLOCK) WHERE fchrItem='U8DRP_SYS_Trade'";
                    using (SqlCommand cmd = new SqlCommand(strSQL, backConn))
                    {
                        Object retO = cmd.ExecuteScalar();
                        if (retO != null) 
                            strTrade = retO.ToString();
                    }
                    // With this error set, the try block changes no flags, but the data-item
                    // update and the save below still run.
                    if (string.IsNullOrEmpty(strTrade)) strError = "参数[企业经营行业]值设置不正确！";
                    backConn.Close();
                }
                if (string.IsNullOrEmpty(strError))
                {
                    // A missing key yields null, and Convert.ToInt32(null) is 0, so it falls into
                    // the old-mode branch. A non-numeric string from the XML overload throws and
                    // is handled by the catch.
                    maxStore = Convert.ToInt32(htLicense[strTrade]);
                    // In old mode, two stores or fewer turn every feature on. With more stores,
                    // only CanCDXS changes, and the other flags keep their earlier values.
                    if (maxStore == 0)//是有老许可模式
                    {
                        oConfig.CanCDXS = currentStore <= 2;
                        if (oConfig.CanCDXS)//符合门店数配置功能
                        {
                            oConfig.PreSale = true;
                            oConfig.GiftToken = true;
                            oConfig.StoreCard = true;
                            oConfig.StoreProcess = true;
                            oConfig.TargetManager = true;
                            oConfig.OweSale = true;
                            oConfig.EInvoice = true;
                        }
                    }
                    else
                    {
                        // Each feature is enabled when its own code has a positive count.
                        oConfig.CanCDXS = currentStore <= maxStore;
                        oConfig.PreSale = Convert.ToInt32(htLicense["1S"]) > 0;
                        oConfig.GiftToken = Convert.ToInt32(htLicense["1U"]) > 0;
                        oConfig.StoreCard = Convert.ToInt32(htLicense["1A"]) > 0;
                        oConfig.StoreProcess = Convert.ToInt32(htLicense["1L"]) > 0;
                        oConfig.TargetManager = Convert.ToInt32(htLicense["1R"]) > 0;
                        oConfig.OweSale = Convert.ToInt32(htLicense["HZ"]) > 0;
                        oConfig.EInvoice = Convert.ToInt32(htLicense["J1"]) > 0;
                    }
                }
            }
            catch (Exception ex)
            {
                strError = ex.Message;
                System.Diagnostics.EventLog.WriteEntry("LicenseInfo", strError);
                // On any exception the store limit here is below two, so only 0 or 1 store in use
                // turns the features on.
                oConfig.CanCDXS = currentStore < 2;
                if (oConfig.CanCDXS)//符合门店数配置功能
                {
                    oConfig.PreSale = true;
                    oConfig.GiftToken = true;
                    oConfig.StoreCard = true;
                    oConfig.StoreProcess = true;
                    oConfig.TargetManager = true;
                    oConfig.OweSale = true;
                    oConfig.EInvoice = true;
                }
            }
            // Runs on success and on failure alike, so the data-item rows always follow the
            // current StoreProcess and TargetManager flags before the config is stored back.
            SetDataItemSchemaEnabled(new string[] { "1L", "1R" }, oConfig);
            ServerConfig.SetConfigObject(oConfig);
        }

        /// <summary>
        /// A non-empty ErrDesc attribute is returned unchanged and nothing else happens. For
        /// example, Model="UJ,1S" and Right="3,1" give {UJ:"3", 1S:"1"}. Split always returns at
        /// least one element, so the length test in practice requires equal counts. A repeated code
        /// in Model makes Hashtable.Add throw, and nothing here catches it.
        /// </summary>
        public static void ReadLicenseInfo(string licenseInfo, out string strError)
        {
            XmlDocument oXmlDoc = new XmlDocument();
            // A null resolver stops the parser from fetching external DTDs or entities.
            oXmlDoc.XmlResolver = null;
            oXmlDoc.LoadXml(licenseInfo);
            XmlElement node = oXmlDoc.DocumentElement;
            strError = node.GetAttribute("ErrDesc");

            if (string.IsNullOrEmpty(strError))
            {
                string strModel = node.GetAttribute("Model");
                string strRight = node.GetAttribute("Right");
                string[] aModel = strModel.Split(',');
                string[] aRight = strRight.Split(',');
                if ((aModel.Length > 0) && (aModel.Length == aRight.Length))
                {
                    Hashtable htLicense = new Hashtable();
                    for (int i = 0; i < aModel.Length; i++)
                        htLicense.Add(aModel[i], aRight[i]);
                    ReadLicenseInfo(htLicense, out strError);
                }
                else
                {
                    System.Diagnostics.EventLog.WriteEntry("LicenseInfo", licenseInfo);
                    strError = "送入的加密信息串有误！";
                }
            }
        }

        /// <summary>
        /// Asks the license component for each trade code and each feature code. GetModelLicense
        /// returns a count and may put a message into o. A non-empty message aborts the loop and
        /// becomes strError, so the worker is never called and the configuration stays untouched.
        /// </summary>
        public static void ReadLicenseInfo(out string strError)
        {
            Hashtable htLicense = new Hashtable();
            object o = null;
            strError = string.Empty;
            UFIDA.U8.DRP.Lib.Business.U8DRP_License.LicenseC SetModelC = new UFIDA.U8.DRP.Lib.Business.U8DRP_License.LicenseC();
            try
            {
                string[] arByModel = new string[] { "UJ", "UP", "UL", "UN", "1S", "1U", "1A", "1L", "1R", "HZ","J1" };
                foreach (string strModel in arByModel)
                {
                    int license = SetModelC.GetModelLicense(strModel, ref o);
                    htLicense.Add(strModel, license);
                    if ((o != null) && !string.IsNullOrEmpty(o.ToString()))
                        throw new Exception(o.ToString());
                }
                ReadLicenseInfo(htLicense, out strError);
            }
            catch (Exception ex)
            {
                strError = ex.Message;
            }
        }

        /// <summary>
        /// Only "1L" and "1R" produce SQL, and other codes are skipped. Each update writes the text
        /// 'true' or 'false' into the license column of fixed row ids. The statements are appended
        /// into a single batch.
        /// </summary>
        private static void SetDataItemSchemaEnabled(string[] licenseList, ServerConfig oConfig)
        {
            string connString = oConfig.GetConnectionString();
            StringBuilder sqlBuilder = new StringBuilder();
            foreach (string license in licenseList)
            {
                if (license == "1L")
                {
                    sqlBuilder.AppendFormat(
                        "UPDATE DataItemSchema SET license='{0}' WHERE id IN ('A7505CBE-4F30-448D-966E-060459F8114D','8447A292-458C-4278-BCEE-68E0E99B74DD','D9E8F8D3-3854-44A6-B1AC-D4A020F9CD12','9A4964A7-7D2B-414D-AF9D-7851B36002FB','FDBB5FEB-B2CF-46FE-A0A6-964B421CAC62')",
                        oConfig.StoreProcess ? "true" : "false");
                }
                else if (license == "1R")
                {
                    sqlBuilder.AppendFormat(
                        "UPDATE DataItemSchema SET license='{0}' WHERE id IN ('A9ACA911-45E9-4E14-97D1-B924271F634A','FBA30E31-FD40-49AD-9135-CD8060BF87EA')",
                        oConfig.TargetManager ? "true" : "false");
                }
            }

            // Skips opening a connection when no statement was built.
            if (sqlBuilder.Length > 0)
            {
                using (SqlConnection conn = new SqlConnection(connString))
                {
                    conn.Open();
                    using (SqlCommand cmd = new SqlCommand(sqlBuilder.ToString(), conn))
                    {
                        cmd.CommandTimeout = 1800;
                        cmd.ExecuteNonQuery();
                    }
                    conn.Close();
                }
            }
        }
    }
}
