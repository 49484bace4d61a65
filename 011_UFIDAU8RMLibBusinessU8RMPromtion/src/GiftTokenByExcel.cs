/*
 * Imports gift tokens from rows supplied as XML. InputByExcel reads the caller's organisation from
 * the userinfo XML and turns every Row element into an INSERT ... SELECT into GiftTokenTemplate,
 * stamping each row with one newly generated main ID, then runs the accumulated SQL. It next calls
 * s_U8RM_GiftTokenInputByExcel with that main ID and the organisation ID, so the procedure can
 * find the rows this call staged. Any fchrError values the procedure returns are collected. Every
 * outcome, an exception included, is reported as an Error element inside a SubCond wrapper.
 */
using System;
using UFIDA.U8.DRP.Lib.Base.ComPlus;
using System.Runtime.InteropServices;
using System.Xml;
using System.Data.SqlClient;
using System.Collections;
using System.Data;
namespace UFIDA.U8.RM.Lib.Business.U8RM_PromtionNet
{
    [ProgId("U8RM_PromtionNet.GiftTokenByExcel")]
    [Guid("7C528C06-113C-4B3F-2569-9E77FECB3B99")]
    [System.EnterpriseServices.Transaction(System.EnterpriseServices.TransactionOption.NotSupported)]
    [ComVisible(true)]
    public class GiftTokenByExcel : U8DRP_ComPlusBase, IGiftTokenByExcel
    {
        private Hashtable strInfo = new Hashtable();
        private Hashtable strStoreInfo = new Hashtable();
        private Hashtable strOrgInfo = new Hashtable();
        /// <summary>
        /// 通过Excel导入礼券
        /// </summary>
        /// <param name="userinfo">UFIDA UserInfo:ID,DBrepID,LANGUAGE,DSN,Account,Sysinfo_CS,REQSRC,REQDATETIME,USERID,WSNO,Exception</param>
        /// <param name="innerxml">xml：Row节点 fchrItemCode,fchrItemID,fintType,fchrGiftTokenCode,flotAmount,fdtmGiftInvalidate,fintStateCN,flotDiscount,fchrSaleStoreCode,fchrOrgCode,fdtmSaleDate</param>
        /// <param name="error">错误类型</param>
        /// <returns>xml类型</returns>
        public String InputByExcel(String userinfo, String innerxml, ref String error)
        {
            XmlDocument OutputXML = new XmlDocument();
            String strExp = "";
            String resultxml = "";
            XmlDocument userinfoXML = new XmlDocument();
            String OrgID = "";
            try
            {
                OutputXML.LoadXml(innerxml);
                userinfoXML.LoadXml(userinfo);
                // OrgID comes from the root element of userinfo, not from innerxml. If the
                // attribute is absent, GetAttribute yields an empty string, and that is still
                // passed on as @fchrAccountID.
                OrgID = userinfoXML.DocumentElement.GetAttribute("OrgID");//当前组织
                XmlElement root = OutputXML.DocumentElement;
                // The //Row XPath matches Row elements at any depth. With no matches the loop adds
                // nothing and strSQL stays empty, so no insert is executed.
                XmlNodeList xnl = root.SelectNodes("//Row");

                String fchrItemCode = "", strSQL = "", fchrItemID = "", fintType = "";

                DBHelp dbhelp = new DBHelp();
                int NumCount = 1;
                string fchrMainID = "";
                strSQL = "";

                // One GUID is generated per call and written into every staged row, tying the
                // whole import together for the stored procedure.
                fchrMainID = System.Guid.NewGuid().ToString();
                foreach (XmlElement xn in xnl)
                {
                    fchrItemCode = xn.GetAttribute("fchrItemCode");

                    fchrItemID = xn.GetAttribute("fchrItemID");
                    fintType = xn.GetAttribute("fintType");
                    strSQL = strSQL + "  INSERT INTO GiftTokenTemplate(fchrMainID,fchrItemID,fchrItemCode,fintType,fchrGiftTokenCode,flotAmount,fdtmGiftInvalidate,fintStateCN,flotDiscount,fchrSaleStoreCode,fchrOrgCode,fdtmSaleDate)";
                    // Each attribute value is quoted after EscapeSql, so numbers and dates are
                    // sent as text for SQL Server to convert on insert. A missing attribute
                    // becomes an empty string literal.
                    strSQL = strSQL + " select  '" + fchrMainID + "','" + EscapeSql(fchrItemID) + "','" + EscapeSql(fchrItemCode) + "','" + EscapeSql(fintType) + "','" + EscapeSql(xn.GetAttribute("fchrGiftTokenCode")) + "','" + EscapeSql(xn.GetAttribute("flotAmount")) + "','" + EscapeSql(xn.GetAttribute("fdtmGiftInvalidate")) + "','" + EscapeSql(xn.GetAttribute("fintStateCN")) + "','" + EscapeSql(xn.GetAttribute("flotDiscount")) + "','" + EscapeSql(xn.GetAttribute("fchrSaleStoreCode")) + "','" + EscapeSql(xn.GetAttribute("fchrOrgCode")) + "','" + EscapeSql(xn.GetAttribute("fdtmSaleDate")) + "' ";
                    if (NumCount == 500)
                    {
                        dbhelp.ExecBackNonQuery(strSQL, userinfo);
                        strSQL = "";
                        NumCount = NumCount + 1;
                    }

                }
                if (strSQL != "")
                    dbhelp.ExecBackNonQuery(strSQL, userinfo);
                //-------------------end 插入模板表------------------
                SqlParameter[] parameters = new SqlParameter[2];
                {
                    SqlParameter param1 = new SqlParameter("@fchrMainID", SqlDbType.NVarChar);
                    param1.Direction = ParameterDirection.Input;
                    param1.Value = fchrMainID;
                    parameters[0] = param1;

                    SqlParameter param2 = new SqlParameter("@fchrAccountID", SqlDbType.NVarChar);
                    param2.Direction = ParameterDirection.Input;
                    param2.Value = OrgID;
                    parameters[1] = param2;

                    DataSet dbproc = dbhelp.ExecProcD("s_U8RM_GiftTokenInputByExcel", userinfo, parameters);
                    dbhelp.CloseConection();

                    // Each returned row's fchrError is appended with a newline separator. For rows
                    // "A" and "B", strExp becomes "A \n B \n "; an empty first table leaves it
                    // empty.
                    if (dbproc != null && dbproc.Tables[0].Rows.Count > 0)
                    {
                        for (int i = 0; i < dbproc.Tables[0].Rows.Count; i++)
                        {
                            strExp = strExp + dbproc.Tables[0].Rows[i]["fchrError"].ToString() + " \n ";
                        }
                    }

                }
            }
            catch (Exception exc)
            {
                // An exception's message replaces any error text collected so far.
                strExp = exc.Message;
            }
            finally
            {
                // This is built in finally, so success and failure return the same envelope.
                // Because resultxml is still empty here, the result is
                // "<SubCond><Error>...</Error></SubCond>".
                String errxml = "<Error>" + strExp + "</Error>";
                resultxml = "<SubCond>" + resultxml + errxml + "</SubCond>";
            }

            return resultxml;
        }

        private static string EscapeSql(string value)
        {
            // Doubling each single quote keeps the value inside its SQL literal, so it's becomes
            // it''s. Null is returned as null.
            if (value == null)
                return value;
            return value.Replace("'", "''");
        }
    }
}
