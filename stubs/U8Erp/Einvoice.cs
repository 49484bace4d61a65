// The ERP stand-in's e-invoice service. The token (POST /TIService/TI_Service.asmx/UpGetToken_VatInovice_One,
// form strAcc=<organization code>): a new token for an account that has e-invoicing (TI_AccInformation
// cGroupCloudClientID), kept in EinvoiceToken, answered as the web service's string holding
// <Root><Item><cValue>0000</cValue><cMes>token</cMes></Item></Root> (another cValue: cMes is the error).
// The e-invoice posts (connparam EinvoiceServerName + /einvoice/<method>?client_id=..&access_token=..):
// einvoiceupload (requestdatas=[{...}]) keeps the invoice request in Einvoice, einvoicereturned (GUID=)
// marks it returned, einvoicedownstatus (timestamp=) lists the states since then; each answers JSON
// {"code":"0000","msg":...}, or a code and msg naming what is wrong (an unknown token or client).
using System;
using System.Data;
using System.Security;
using System.Text;

namespace U8ErpStandIn
{
    public class EinvoiceToken : ErpHandler
    {
        public override bool Handles(ErpRequest request)
        {
            return request.Path.Equals("/TIService/TI_Service.asmx/UpGetToken_VatInovice_One", StringComparison.OrdinalIgnoreCase);
        }

        public override string Answer(ErpRequest request)
        {
            string account = request.Form("strAcc");
            DataTable client = Erp.Query("SELECT cValue FROM TI_AccInformation WHERE cAcc = @p0 AND cName = 'cGroupCloudClientID'", account);
            string code = "0000", message;
            if (client.Rows.Count == 0)
            {
                code = "1001";
                message = "账套" + account + "未开通电子发票";
            }
            else
            {
                message = Guid.NewGuid().ToString("N");
                Erp.Execute("INSERT INTO EinvoiceToken (cToken, cAcc, cClientID, dIssued) VALUES (@p0, @p1, @p2, GETDATE())", message, account, client.Rows[0][0]);
            }
            string root = string.Format("<Root><Item><cValue>{0}</cValue><cMes>{1}</cMes></Item></Root>", code, SecurityElement.Escape(message));
            return "<?xml version=\"1.0\" encoding=\"utf-8\"?><string xmlns=\"http://tempuri.org/\">" + SecurityElement.Escape(root) + "</string>";
        }
    }

    public class EinvoicePost : ErpHandler
    {
        public override bool Handles(ErpRequest request)
        {
            return request.Path.StartsWith("/einvoice/", StringComparison.OrdinalIgnoreCase);
        }

        public override string Answer(ErpRequest request)
        {
            DataTable token = Erp.Query("SELECT cAcc FROM EinvoiceToken WHERE cToken = @p0 AND cClientID = @p1", request.Query["access_token"], request.Query["client_id"]);
            if (token.Rows.Count == 0) return Json("1002", "Token无效或client_id不符");
            string method = request.Path.Substring("/einvoice/".Length).ToLowerInvariant();
            string account = token.Rows[0][0].ToString();
            if (method == "einvoiceupload")
            {
                Newtonsoft.Json.Linq.JArray invoices = Newtonsoft.Json.Linq.JArray.Parse(request.Body.Substring(request.Body.IndexOf('=') + 1));
                foreach (Newtonsoft.Json.Linq.JToken invoice in invoices)
                {
                    string guid = (string)invoice["GUID"];
                    if (string.IsNullOrEmpty(guid)) return Json("2001", "GUID不能为空");
                    Erp.Execute("DELETE FROM Einvoice WHERE cGUID = @p0; INSERT INTO Einvoice (cGUID, cAcc, cFPQQLSH, cLSDBH, iJSHJ, cRequest, cState, dChanged) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, N'已上传', GETDATE())",
                        guid, account, (string)invoice["FPQQLSH"], (string)invoice["LSDBH"], (string)invoice["JSHJ"], invoice.ToString());
                }
                return Json("0000", "上传成功" + invoices.Count + "张");
            }
            if (method == "einvoicereturned")
            {
                int changed = Erp.Execute("UPDATE Einvoice SET cState = N'已退回', dChanged = GETDATE() WHERE cGUID = @p0 AND cAcc = @p1", request.Form("GUID"), account);
                return changed == 0 ? Json("2002", "没有发票" + request.Form("GUID")) : Json("0000", "退回成功");
            }
            if (method == "einvoicedownstatus")
            {
                DateTime since = new DateTime(1970, 1, 1, 8, 0, 0).AddSeconds(double.Parse(request.Form("timestamp") ?? "0"));
                DataTable states = Erp.Query("SELECT cGUID AS GUID, cLSDBH AS LSDBH, cState AS STATE FROM Einvoice WHERE cAcc = @p0 AND dChanged >= @p1", account, since);
                return "{\"code\":\"0000\",\"msg\":\"\",\"datas\":" + Newtonsoft.Json.JsonConvert.SerializeObject(states) + "}";
            }
            return Json("1003", "没有接口" + method);
        }

        private static string Json(string code, string msg)
        {
            return "{\"code\":" + Newtonsoft.Json.JsonConvert.ToString(code) + ",\"msg\":" + Newtonsoft.Json.JsonConvert.ToString(msg) + "}";
        }
    }
}
