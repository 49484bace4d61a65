/*
 * Checks that the sales receipt previewed in a grid qualifies for an electronic invoice, asks the
 * online invoice helper to create it, and then stores an invoice URL and state on the retail
 * voucher. Checks run in this order: the system license, the receipt header, the gathering amounts
 * read from the database, the allowed invoicing window, and then each detail line. The method
 * shows a warning and returns false at the first check that fails. Once all checks pass, the
 * dataset's tables are renamed for the duration of the helper call. A successful call is followed
 * by the database update.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using UFIDA.Retail.Components;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.InputData
{
    /// <summary>
    /// 销售小票预览参照开电子发票
    /// </summary>
    public partial class ExteriorFunctionForReceipt
    {
        /// <summary>
        /// Returns true only when MakeInvoice reports 0 and the RetailVouch update has been issued.
        /// Every earlier exit shows a message and returns false without changing the database.
        /// </summary>
        public bool GetReceipt(object sender, ExternalMethodCallArgs args)
        {
            if (!Tools.GetBoolSysPara("LicenseInfoEInvoice"))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0182);
                return false;
            }
            HandleEvent handleEvent = args.HandleEvent;
            // The grid's DataSource must be a DataSet that holds tables named DTMain and DTDetail.
            // Only the first DTMain row is read as the receipt header.
            ExUltraGrid exUltraGrid = HandleEventHelper.FindControl("NAME382", handleEvent.SourceForm) as ExUltraGrid;
            DataSet dsMain = exUltraGrid.DataSource as DataSet;
            DataTable dt = dsMain.Tables["DTDetail"];
            string vouchID = "";
            if (dt == null || dt.Rows.Count <= 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0190);
                return false;
            }
            StringBuilder sb = new StringBuilder();
            InvoiceParameter parameter = new InvoiceParameter();
            // A positive flotNewNoGatheringMoney on the header stops the invoice.
            if (UFIDA.Retail.Common.Tools.GetDblColumnValue(dsMain.Tables["DTMain"].Rows[0]["flotNewNoGatheringMoney"]) > 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0185);
                return false;
            }

            // The pay-state text is compared exactly, so a value with other spacing or wording
            // passes both of these checks.
            if (dsMain.Tables["DTMain"].Rows[0]["fintpaystate"].ToString() == "已退订")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0187);
                return false;
            }
            if ( dsMain.Tables["DTMain"].Rows[0]["fintpaystate"].ToString() == "未交货")
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0185);
                return false;
            }

            parameter.fchrRetailVouchID = dsMain.Tables["DTMain"].Rows[0]["fchrretailvouchid"].ToString();
            double money1 = 0.0;//电子发票种券金额被当做实收款
            double money2 = 0.0;
            // Sums flotMoney over gathering detail rows of this retail voucher that are flagged as
            // gift token or stored card. Single quotes in the ID are doubled so the value stays
            // inside the SQL string literal.
            string SQL = string.Format(@"select sum(flotMoney) from GatheringVouch left join GatheringVouchDetail on GatheringVouch.fchrGatheringVouchID = GatheringVouchDetail.fchrGatheringVouchID where GatheringVouch.fchrRetailVouchID = '{0}' and (GatheringVouchDetail.fbitIsGiftToken = 1 or GatheringVouchDetail.fbitIsStoredCard = 1)", parameter.fchrRetailVouchID.Replace("'", "''"));
            object obj1 = SqlAccess.ExecuteScalar(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, SQL);
            if (obj1 != null)
            {
                money1 = Tools.GetDblColumnValue(obj1.ToString());
            }
            // ExecuteScalar yields the first column of the first row, so only one gathering
            // voucher's flotGatheringMoney is compared when several match.
            string SQL1 = string.Format(@"select flotGatheringMoney from GatheringVouch where fchrRetailVouchID = '{0}'", parameter.fchrRetailVouchID.Replace("'", "''"));
            object obj2 = SqlAccess.ExecuteScalar(SysPara.GetSysPara("SysConn").ToString(), CommandType.Text, SQL1);
            if (obj2 != null)
            {
                money2 = Tools.GetDblColumnValue(obj2.ToString());
            }

            // A receipt with zero gathered money cannot be invoiced.
            if (money2 == 0)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0189);
                return false;
            }

            //如果种券金额和实际金额相等
            if (money2.Equals(money1))
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0186);
                return false;
            }
            parameter.fchrcode = dsMain.Tables["DTMain"].Rows[0]["fchrcode"].ToString();
            parameter.fdtmdate = dsMain.Tables["DTMain"].Rows[0]["fdtmdate"].ToString();
            // The last allowed date is the receipt date plus eInvoiceAllowTime days. With an
            // allowance of 30, a receipt made at 10:00 on day D is refused from 10:00 on day D+30
            // onward.
            parameter.fdtmInvalidDate = Convert.ToDateTime(UFIDA.Retail.Common.Tools.GetStringColumnValue(dsMain.Tables["DTMain"].Rows[0]["fdtmDate"])).AddDays(SysPara.GetInteger("eInvoiceAllowTime")).ToString();
            DateTime dt1 = Convert.ToDateTime(parameter.fdtmInvalidDate);
            if (DateTime.Now > dt1)
            {
                RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0188);
                return false;
            }
            parameter.fchrMaker = dsMain.Tables["DTMain"].Rows[0]["fchrMaker"].ToString();
            parameter.fchrMemo = dsMain.Tables["DTMain"].Rows[0]["fchrRemark"].ToString();
            //明细信息集
            parameter.invoiceDetailInfo = new List<InvoiceDetail>();
                InvoiceDetail invoiceDetailInfo = new InvoiceDetail();
            // Each detail row is checked in turn: a returned quantity, a zero tax rate, or a
            // missing or zero custom field in the eInvoicedef column rejects the whole receipt.
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                DataRow dr = dt.Rows[i];
                #region 判断是否可以生成电子发票
                //退货返券商品不能开
                if (!string.IsNullOrEmpty(Tools.GetStringColumnValue(dr["flotRetQuantity"])))
                {
                    RetailMessageBox.ShowWarning(UFIDA_Retail_InputData.RES_STR_INFO_0187);
                    return false;
                }
                // The tax rate is taken as a fraction and multiplied into SE below. For example,
                // flotMoney 100 with floatSaleTax 0.13 gives SE 13.
                invoiceDetailInfo.SL = Tools.GetDblColumnValue(dr["floatSaleTax"]);//商品税率
                if (invoiceDetailInfo.SL == 0)
                {
                    sb.AppendFormat(UFIDA_Retail_InputData.RES_STR_INFO_0183, invoiceDetailInfo.XMMC);
                    RetailMessageBox.ShowWarning(sb.ToString());
                    return false;
                }

                // The eInvoicedef system parameter must name a DTDetail column, and that column
                // must be nonzero on every row. An empty parameter or a missing column is reported
                // with the same message.
                string einvoicedef=Tools.GetStringSysPara("eInvoicedef"); //自定义档案名
                if (!string.IsNullOrEmpty(einvoicedef))
                {
                    if (dt.Columns.Contains(einvoicedef) )
                    {
                        if (Tools.GetDblColumnValue(dr[einvoicedef]) == 0 )
                        {
                            sb.AppendFormat(UFIDA_Retail_InputData.RES_STR_INFO_0184, invoiceDetailInfo.XMMC);
                            RetailMessageBox.ShowWarning(sb.ToString());
                            return false;
                        }
                    }
                    else
                    {
                        sb.AppendFormat(UFIDA_Retail_InputData.RES_STR_INFO_0184, invoiceDetailInfo.XMMC);
                        RetailMessageBox.ShowWarning(sb.ToString());
                        return false;
                    }
                }
                else
                {
                    sb.AppendFormat(UFIDA_Retail_InputData.RES_STR_INFO_0184, invoiceDetailInfo.XMMC);
                    RetailMessageBox.ShowWarning(sb.ToString());
                    return false;
                }
                invoiceDetailInfo.SE = Tools.GetDblColumnValue(dr["flotMoney"]) * invoiceDetailInfo.SL;
                // The remaining invoice line fields are filled with fixed defaults: line number
                // "0", empty codes, and preferential flag 0.
                invoiceDetailInfo.HH = "0";
                invoiceDetailInfo.ZKHHH = string.Empty;
                invoiceDetailInfo.SPBM = string.Empty;
                invoiceDetailInfo.ZXBM = string.Empty;
                invoiceDetailInfo.YHZCBS = 0;
                invoiceDetailInfo.LSLBS = string.Empty;
                invoiceDetailInfo.ZZSTSGL = string.Empty;
                #endregion
                parameter.invoiceDetailInfo.Add(invoiceDetailInfo);
            }
            //调用接口生成发票记录
            dsMain.Tables["DTMain"].TableName = "Main";
            dsMain.Tables["DTDetail"].TableName = "Detail";
            // MakeInvoice receives the same DataSet while its tables are temporarily named Main
            // and Detail. vouchID is passed by reference and, on failure, holds the text shown to
            // the user.
            int iRet = InvoiceOnlineHelper.MakeInvoice(dsMain, ref vouchID);
            // Names are restored by index, which assumes DTMain and DTDetail are the first and
            // second tables.
            dsMain.Tables[0].TableName = "DTMain";
            dsMain.Tables[1].TableName = "DTDetail";
            if (iRet != 0)
            {
                RetailMessageBox.ShowExclamation(vouchID);
                return false;
            }
            // Builds a quoted, comma-separated ID list for the IN clause. Here it holds at most
            // the one voucher ID.
            StringBuilder sbretailvouchids = new StringBuilder();
            if (!string.IsNullOrEmpty(parameter.fchrRetailVouchID))
            {
                if (sbretailvouchids.Length > 0)
                {
                    sbretailvouchids.Append(",'" + parameter.fchrRetailVouchID.Replace("'", "''") + "'");
                }
                else
                {
                    sbretailvouchids.Append("'" + parameter.fchrRetailVouchID.Replace("'", "''") + "'");
                }
            }

            if (!string.IsNullOrEmpty(sbretailvouchids.ToString()))
            {
                // With no EinvoiceServerName set, a built-in base URL is used. Otherwise
                // "/retail/index?guid=" is appended to the configured server.
                string EInvoiceServerName = Tools.GetStringSysPara("EinvoiceServerName");

                if (string.IsNullOrEmpty(EInvoiceServerName))
                {
                    EInvoiceServerName = "http://einvoice.example/retail/index?guid=";
                }
                else
                {
                    EInvoiceServerName = EInvoiceServerName + "/retail/index?guid=";
                }

                // The stored URL is the base followed by the voucher's own ID, converted in SQL,
                // and finteInvoiceState becomes 1. This update runs on SysPara.ConnectionString,
                // while the earlier reads used the SysConn parameter.
                string updateSql1 = string.Format(@"SET NOCOUNT OFF;UPDATE RetailVouch SET fchreInvoiceURL='{0}'+convert(varchar(100),fchrRetailVouchID), finteInvoiceState=1 WHERE fchrRetailVouchID IN ({1})", EInvoiceServerName.Replace("'", "''"), sbretailvouchids);
                SqlAccess.ExecuteNonQuery(SysPara.ConnectionString, System.Data.CommandType.Text, updateSql1);
            }
            return true;
        }
    }
}
