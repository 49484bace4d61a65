// The ERP stand-in's online (O2O) orders, as the head office's order handler (O2OU8Handler) posts them:
// eb_trade_o2o (proc query) lists the orders of a store, eb_refund_o2o (query) the open refunds of its taken
// orders, each with its lines, as its stylesheet SCM2RM_ECOrder.xslt reads them; eb_o2o_update takes an open
// order (o2o_status 1, with the store's sale in outid and the money) or stops it (2); o2o_refund closes an
// open refund, returned with the store's return in outid, else stopped. Tables EbTrade, EbTradeLine, EbRefund.
using System;
using System.Data;
using System.Security;
using System.Text;
using System.Xml;

namespace U8ErpStandIn
{
    public class OnlineOrders : ErpHandler
    {
        private const string Orders = "SELECT t.*, r.cCode AS cRefundCode, r.cStatus AS cRefundStatus, r.cSid FROM EbTrade t LEFT JOIN EbRefund r ON r.TradeID = t.AutoID"
            + " WHERE (@p0 = '' OR t.cWhCode = @p0) AND (@p1 = '' OR t.cStoreCode = @p1) AND (@p2 = '' OR CONVERT(nvarchar(20), t.AutoID) = @p2)"
            + " AND (@p3 = '' OR t.tid = @p3) AND (@p4 = '' OR t.cReceiverName = @p4) AND (@p5 = '' OR t.cReceiverMobile = @p5)"
            + " AND (@p6 = '' OR t.cBuyerNick = @p6) AND (@p7 = '' OR t.cPickupCode = @p7) AND (@p8 = '' OR r.cSid = @p8)"
            + " AND (@p9 = '' OR EXISTS (SELECT 1 FROM EbTradeLine l WHERE l.TradeID = t.AutoID AND l.cInvCode = @p9))"
            + " AND (@p10 = '' OR t.dCreated >= CONVERT(datetime, @p10)) AND (@p11 = '' OR t.dCreated < DATEADD(day, 1, CONVERT(datetime, @p11)))";

        public override bool Handles(ErpRequest request)
        {
            return request.IsEai("eb_trade_o2o", "query") || request.IsEai("eb_refund_o2o", "query") || request.IsEai("eb_o2o_update") || request.IsEai("o2o_refund");
        }

        public override string Answer(ErpRequest request)
        {
            if (request.IsEai("eb_o2o_update")) return Take(request);
            if (request.IsEai("o2o_refund")) return Refund(request);
            bool refunds = request.IsEai("eb_refund_o2o");
            XmlElement f = (XmlElement)request.Document.SelectSingleNode(request.RootTag + "/field");
            DataTable orders = Erp.Query(Orders, f.GetAttribute("cwhcode"), f.GetAttribute("cstorecode"), f.GetAttribute("autoid"), f.GetAttribute("tid"),
                f.GetAttribute("receiver_name"), f.GetAttribute(refunds ? "original_receiver_mobile" : "receiver_mobile"), f.GetAttribute("buyer_nick"),
                f.GetAttribute("cPickupCode"), refunds ? f.GetAttribute("sid") : "", f.GetAttribute("cinvcode"), f.GetAttribute("starttime"), f.GetAttribute("endtime"));
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("<?xml version=\"1.0\" encoding=\"utf-8\"?><ufinterface sender=\"u8\" receiver=\"{0}\" roottag=\"{1}\" proc=\"query\"><{1}>", Esc(request.Document.GetAttribute("sender")), request.RootTag);
            foreach (DataRow o in orders.Rows)
            {
                if (refunds && (o["cRefundCode"] == DBNull.Value || o["cStatus"].ToString() != "Shipped")) continue;
                sb.AppendFormat("<{0} autoid=\"{1}\" code=\"{2}\" status=\"{3}\" tid=\"{4}\" created=\"{5:yyyy-MM-dd HH:mm:ss}\" receiver_name=\"{6}\" receiver_mobile=\"{7}\" receiver_address=\"{8}\" receiver_zip=\"{9}\" buyer_nick=\"{10}\" pickupcode=\"{11}\" sid=\"{12}\" paymode=\"{13}\" refund=\"{14}\" refund_mobile=\"{15}\">",
                    refunds ? "refund" : "order", o["AutoID"], Esc(o["cCode"]), Esc(o[refunds ? "cRefundStatus" : "cStatus"]), Esc(o["tid"]), o["dCreated"],
                    Esc(o["cReceiverName"]), Esc(o["cReceiverMobile"]), Esc(o["cReceiverAddress"]), Esc(o["cReceiverZip"]), Esc(o["cBuyerNick"]), Esc(o["cPickupCode"]), Esc(o["cSid"]), Esc(o["cPayMode"]), refunds ? Esc(o["cRefundCode"]) : "", refunds ? Esc(o["cReceiverMobile"]) : "");
                foreach (DataRow l in Erp.Query("SELECT * FROM EbTradeLine WHERE TradeID = @p0 ORDER BY AutoID", o["AutoID"]).Rows)
                {
                    sb.AppendFormat("<entry autoid=\"{0}\" cinvcode=\"{1}\" cinvname=\"{2}\" quantity=\"{3}\" price=\"{4}\" money=\"{5}\"/>",
                        l["AutoID"], Esc(l["cInvCode"]), Esc(l["cInvName"]), l["iQuantity"], l["iPrice"], l["iMoney"]);
                }
                sb.AppendFormat("</{0}>", refunds ? "refund" : "order");
            }
            return sb.AppendFormat("</{0}></ufinterface>", request.RootTag).ToString();
        }

        /// <summary>eb_o2o_update: an open order is taken (o2o_status 1) or stopped (2).</summary>
        private static string Take(ErpRequest request)
        {
            string autoid = Text(request, "header/autoid"), status = Text(request, "header/o2o_status");
            DataTable order = Erp.Query("SELECT cCode, cStatus FROM EbTrade WHERE CONVERT(nvarchar(20), AutoID) = @p0", autoid);
            if (order.Rows.Count == 0) return Return(request, autoid, "1", "电商订单" + autoid + "不存在");
            if (order.Rows[0]["cStatus"].ToString() != "Effective") return Return(request, autoid, "1", "电商订单" + order.Rows[0]["cCode"] + "已" + order.Rows[0]["cStatus"] + "，不能再处理");
            if (status == "1")
            {
                decimal paid;
                decimal.TryParse(Text(request, "header/money"), out paid);
                Erp.Execute("UPDATE EbTrade SET cStatus = 'Shipped', cOutID = @p1, iPaid = @p2 WHERE CONVERT(nvarchar(20), AutoID) = @p0", autoid, Text(request, "header/outid"), paid);
            }
            else if (status == "2") Erp.Execute("UPDATE EbTrade SET cStatus = 'Closed' WHERE CONVERT(nvarchar(20), AutoID) = @p0", autoid);
            else return Return(request, autoid, "1", "不支持的订单状态：" + status);
            return Return(request, autoid, "0", "成功");
        }

        /// <summary>o2o_refund: an open refund is returned (with the store's return in outid) or stopped.</summary>
        private static string Refund(ErpRequest request)
        {
            string code = Text(request, "header/refundCode"), outid = Text(request, "header/outid");
            DataTable refund = Erp.Query("SELECT cStatus FROM EbRefund WHERE cCode = @p0", code);
            if (refund.Rows.Count == 0) return Return(request, code, "1", "退款单" + code + "不存在");
            if (refund.Rows[0]["cStatus"].ToString() != "Effective") return Return(request, code, "1", "退款单" + code + "已" + refund.Rows[0]["cStatus"] + "，不能再处理");
            Erp.Execute("UPDATE EbRefund SET cStatus = @p1, cOutID = @p2 WHERE cCode = @p0", code, outid.Length > 0 ? "Returned" : "Closed", outid);
            return Return(request, code, "0", "成功");
        }

        private static string Text(ErpRequest request, string path)
        {
            XmlNode node = request.Document.SelectSingleNode(request.RootTag + "/" + path);
            return node == null ? "" : node.InnerText.Trim();
        }

        private static string Esc(object value)
        {
            return SecurityElement.Escape(value == DBNull.Value ? "" : Convert.ToString(value));
        }
    }
}
