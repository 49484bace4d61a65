/*
 * Saves the stock-out step of a presale receipt inside the caller's transaction. SavePresell picks
 * the path from PresellBillState. The refund path runs one stock-out-back stored procedure. The
 * shipment path first writes detail rows through CommonOperator.ExecRetailVouchDetail and then
 * runs the shipment procedure built by GetShipmentMainBillSQL. The ReceiveMethod system parameter
 * selects the RG or R variant of each procedure. On both paths, a result table that has rows means
 * failure: its first cell is shown and false is returned.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;
using UFIDA.Retail.Discount;

namespace UFIDA.Retail.RetailReceipt
{
    public class SavePresellBill
    {
        public DataSet objBillData = null;                                         //需要保存的数据源(包含mainbill和detail两部分数据)

        #region SavePresell 预约出库调用
        /// <summary>
        /// 预约出库
        /// </summary>
        /// <param name="ITransaction">SQL事务处理。目前空值代表使用SQL 数据库</param>
        /// <param name="objDetailData">明细表数据</param>
        /// <param name="objMDLSellBill">单据头数据</param>
        ///  <param name="saveType">单据保存下去访问模式：0增加、1修改、2显示</param>
        ///  <param name="IsSubsequent">是否执行后续操作</param>
        /// <returns></returns>
        public bool SavePresell(IDbTransaction ITransaction, ItemData objDetailData, MDLSellBill objMDLSellBill, int saveType, ref bool IsSubsequent)
        {
            bool saveVouch = true;
            // States above 4 take the refund path; for example, 5 creates a refund bill and 4
            // saves the shipment.
            if (objMDLSellBill.PresellBillState > 4)
            {
                saveVouch = SaveShipmentBack(ITransaction, objMDLSellBill, ref IsSubsequent);  //预约出库退款时，新增预约出库退款单据
            }
            else
            {
                saveVouch = SaveShipment(ITransaction, objDetailData, objMDLSellBill, saveType, ref IsSubsequent);  //预约出库时，保存预约出库单
            }
            return saveVouch;
        }
        #region SaveShipmentBack 预约出库退款时调用

        /// <summary>
        /// 预约出库退款时，新增预约出库退款单据
        /// </summary>
        /// <param name="ITransaction">SQL事务处理。目前空值代表使用SQL 数据库</param>
        /// <param name="objMDLSellBill">单据头数据</param>
        ///  <param name="IsSubsequent">是否执行后续操作</param>
        /// <returns></returns>
        private bool SaveShipmentBack(IDbTransaction ITransaction, MDLSellBill objMDLSellBill, ref bool IsSubsequent)
        {
            
            // A ReceiveMethod of 2 selects the RG procedure variants; any other value selects the
            // R variants.
            int ReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");                 //添加判断使用门店货架库存还是门店整体库存
            bool saveVouch = true;
            System.Text.StringBuilder sbSql = new StringBuilder();

            String sCreateDepid = Tools.GetStringSysPara("部门ID");                       //部门ID
            String sChooseSalerId = Tools.GetStringSysPara("选择的营业员ID");             //营业员ID
            String sChooseDeWorkTimeID = Tools.GetStringSysPara("班次ID");                //班次ID
            String sSubReasonID = Tools.GetStringSysPara("退订原因ID");                   //退订原因ID
            //为空转为Null
            if (string.IsNullOrEmpty(sCreateDepid))
            { sCreateDepid = "NULL"; }
            else
            { sCreateDepid = "'" + sCreateDepid + "'"; }

            if (string.IsNullOrEmpty(sChooseSalerId))
            { sChooseSalerId = "NULL"; }
            else
            { sChooseSalerId = "'" + sChooseSalerId + "'"; }

            if (string.IsNullOrEmpty(sChooseDeWorkTimeID))
            { sChooseDeWorkTimeID = "NULL"; }
            else
            { sChooseDeWorkTimeID = "'" + sChooseDeWorkTimeID + "'"; }

            if (string.IsNullOrEmpty(sSubReasonID))
            { sSubReasonID = "NULL"; }
            else
            { sSubReasonID = "'" + sSubReasonID + "'"; }

            if (ReceiveMethod == 2)
            {
                // The receipt ID is embedded as a quoted literal, with quotes doubled by
                // EscapeSqlText.
                sbSql.AppendFormat("Exec procShipmentBackForRGVouch @fchrRetailVouchID='{0}';",EscapeSqlText(objMDLSellBill.fchrRetailVouchID));
            }
            else
            {
                sbSql.AppendFormat("Exec procShipmentBackForRVouch @fchrRetailVouchID='{0}';",EscapeSqlText(objMDLSellBill.fchrRetailVouchID));
            }
            
            //提交Sql命令，返回的结果表中有数据即为处理不成功，显示第一行第一列的内容
            DataSet dataSetCheckResult;

            try
            {
                dataSetCheckResult = null;
                try
                {
                    // Runs on the caller's transaction. If the call throws, the message shows the
                    // SQL text and error, and false is returned without setting IsSubsequent.
                    dataSetCheckResult = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sbSql.ToString());
                }
                catch (Exception exc)
                {
                    string strMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0250, sbSql.ToString(), exc.Message);
                    ItemData.MessageBox("保存单据", "BCDJ0003", strMsg);
                    return false;
                }

                // The procedure signals failure by returning rows; the first non-empty table's
                // first cell becomes the user message.
                if (dataSetCheckResult != null)
                {
                    for (int i = 0; i < dataSetCheckResult.Tables.Count; i++)
                    {
                        System.Data.DataTable dataTable = dataSetCheckResult.Tables[i];
                        if (dataTable.Rows.Count > 0)
                        {
                            ItemData.MessageBox("保存单据", "BCDJ0003", dataTable.Rows[0][0].ToString());
                            return false;
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                // Exceptions raised outside the execute call are only logged, with the ErrorCode
                // appended for SqlException. They set IsSubsequent to true and show no message
                // box.
                saveVouch = false;
                IsSubsequent = true;
                string sqlError = exc.Message;
                if (exc is System.Data.SqlClient.SqlException)
                {
                    int code = (exc as System.Data.SqlClient.SqlException).ErrorCode;
                    sqlError = sqlError + "\n错误号码：" + code.ToString();
                }
                Logger.WriteLine(sqlError);
            }

            return saveVouch;
        }

        /// <summary>
        /// 从结果XML中获取收款单主键和单号
        /// </summary>
        /// <param name="sResultXML"></param>
        /// <param name="fchrGatheringVouchID"></param>
        /// <param name="fchrCode"></param>
        /// <returns></returns>
        private bool GetPrimaryKeyAndNo(string sResultXML, ref string fchrGatheringVouchID, ref string fchrCode)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(sResultXML);
                XmlNode node = doc.DocumentElement.SelectSingleNode("fchrGatheringVouchID");
                fchrGatheringVouchID = Tools.GetStringAttribute((System.Xml.XmlElement)node, "Value");

                node = doc.DocumentElement.SelectSingleNode("fchrCode");
                fchrCode = Tools.GetStringAttribute((System.Xml.XmlElement)node, "Value");
            }
            catch
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0166);
                return false;
            }
            return true;
        }

        private string GetShipmentMainBillSQL(MDLSellBill objMDLSellBill)
        {
            // Reads ReceiveMethod again, so this choice matches the one made for the refund
            // procedure.
            int ReceiveMethod = Tools.GetIntSysPara("ReceiveMethod");                 //添加判断使用门店货架库存还是门店整体库存
            System.Text.StringBuilder sbSql = new StringBuilder();
            if (ReceiveMethod == 2)
            {
                // The RG variant also passes the absolute gathering amount (e.g. -120.5 becomes
                // 120.5) and BillDate converted to DateTime. The date is formatted into a literal
                // with the current culture's DateTime.ToString. The R variant passes only the
                // receipt ID.
                sbSql.AppendFormat("Exec procShipmentForRGVouch @fchrRetailVouchID='{0}',@GatheringMoney={1},@shipmentdate='{2}';",EscapeSqlText(objMDLSellBill.fchrRetailVouchID),Math.Abs(objMDLSellBill.GatheringMoney),Convert.ToDateTime(objMDLSellBill.BillDate));
            }
            else
            {
                sbSql.AppendFormat("Exec procShipmentForRVouch @fchrRetailVouchID='{0}';",EscapeSqlText(objMDLSellBill.fchrRetailVouchID));
            }
            return sbSql.ToString();
        }

        /// <summary>
        /// 转义SQL字符串常量中的单引号
        /// </summary>
        private static string EscapeSqlText(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }
        #endregion

        #region SaveShipment 预约出库时调用
        /// <summary>
        /// 保存预约出库单
        /// </summary>
        /// <param name="ITransaction">SQL事务处理。目前空值代表使用SQL 数据库</param>
        /// <param name="objDetailData">明细表数据</param>
        /// <param name="objMDLSellBill">单据头数据</param>
        ///  <param name="saveType">单据保存下去访问模式：0增加、1修改、2显示</param>
        ///  <param name="IsSubsequent">是否执行后续操作</param>
        /// <returns></returns>
        private bool SaveShipment(IDbTransaction ITransaction, ItemData objDetailData, MDLSellBill objMDLSellBill, int saveType, ref bool IsSubsequent)
        {
            bool saveVouch = true;
            XmlDocument xmlDocTemp = new XmlDocument();
            System.Text.StringBuilder sbSql = new StringBuilder();
            //装载xml文件模板
            xmlDocTemp.Load(SysPara.GetSysPara("DataPath") + "\\XML\\DataSource\\Save_RetailVouch.xml");

            // The template's Detail node is passed to the detail writer along with the receipt ID
            // and saveType.
            XmlNode nodeDetail = xmlDocTemp.DocumentElement.SelectSingleNode("Detail");

            //单据体
            saveVouch = CommonOperator.ExecRetailVouchDetail(ITransaction, objDetailData, nodeDetail, objMDLSellBill.fchrRetailVouchID, saveType, true);
            // A detail failure stops before the main-bill procedure runs, so the shipment
            // procedure never executes for a receipt whose rows failed.
            if (!saveVouch)
            {
                return saveVouch;
            }

            try
            {
                sbSql.Append(GetShipmentMainBillSQL(objMDLSellBill));
                //提交Sql命令，返回的结果表中有数据即为处理不成功，显示第一行第一列的内容
                DataSet dataSetCheckResult;
                
                dataSetCheckResult = null;
                try
                {
                    // Same execution and failure handling as the refund path: an exception shows
                    // the SQL and error and returns false, and rows in any result table are
                    // reported as failure.
                    dataSetCheckResult = SqlAccess.ExecuteDataset(ITransaction, CommandType.Text, sbSql.ToString());

                }
                catch (Exception exc)
                {
                    string strMsg = string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0250, sbSql.ToString(), exc.Message);
                    ItemData.MessageBox("保存单据", "BCDJ0003", strMsg);
                    saveVouch = false;
                    return saveVouch;
                }

                if (dataSetCheckResult != null)
                {
                    for (int i = 0; i < dataSetCheckResult.Tables.Count; i++)
                    {
                        System.Data.DataTable dataTable = dataSetCheckResult.Tables[i];
                        if (dataTable.Rows.Count > 0)
                        {
                            ItemData.MessageBox("保存单据", "BCDJ0003", dataTable.Rows[0][0].ToString());
                            saveVouch = false;
                            return saveVouch;
                        }
                    }
                }
            }
           catch(System.Exception exc)
            {
                // As on the refund path, other exceptions are logged, set IsSubsequent to true and
                // return false without a message box.
                saveVouch = false;
                IsSubsequent = true;
                string sqlError = exc.Message;
                if (exc is System.Data.SqlClient.SqlException)
                {
                    int code = (exc as System.Data.SqlClient.SqlException).ErrorCode;
                    sqlError = sqlError + "\n错误号码：" + code.ToString();
                }
                Logger.WriteLine(sqlError);
            }

            return saveVouch;
        }
        #endregion
        #endregion
    }
}
