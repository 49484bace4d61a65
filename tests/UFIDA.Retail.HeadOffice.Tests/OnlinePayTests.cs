/*
 * Pays through the WeChat, SQB and Alipay helpers under a fixed store and account, with a fresh
 * trade number for each test. For WeChat and SQB, the first pay returns 1 with an unpaid message.
 * The test then posts the trade number to that gateway's paid endpoint at the head office, and a
 * second pay returns 0 with a transaction ID made from the trade number. Alipay is only checked to
 * answer unpaid.
 */
using System;
using System.Net;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;
using Xunit;

namespace UFIDA.Retail.HeadOffice.Tests
{
    /// <summary>Online pay of the shipped store through its WXPayOnLineHelper, SQBPayOnLineHelper and AliPayOnLineHelper: the head office finds the
    /// store's pay account and the gateways' stand-ins answer unpaid, or paid once the test has paid the WeChat or SQB trade.</summary>
    public class OnlinePayTests
    {
        /// <summary>
        /// "T" plus 20 hex digits gives each test a 21-character trade number.
        /// </summary>
        private readonly string tradeNo = "T" + Guid.NewGuid().ToString("N").Substring(0, 20);

        public OnlinePayTests()
        {
            // Registers HeadOffice's server address and proxy parameters before any helper call.
            System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(HeadOffice).TypeHandle);
            SysPara.AddSysPara("StoreId", "50000000-0000-0000-0000-000000000001");
            SysPara.AddSysPara("AccountId", "A0000000-0000-0000-0000-000000000001");
        }

        /// <summary>
        /// Sends the same parameters on every call and copies pay.transactionID out after the call,
        /// since the second pay's assertion reads it.
        /// </summary>
        private int WeChatPay(ref string message, out string transactionID)
        {
            WXPayParameter pay = new WXPayParameter();
            pay.operateType = WXPayOperateType.Pay;
            pay.authCode = "134512345678901234";
            pay.body = "sale";
            pay.outTradNO = tradeNo;
            pay.totalFee = "1250";
            int result = WXPayOnLineHelper.WXPay(pay, ref message);
            transactionID = pay.transactionID;
            return result;
        }

        [Fact]
        public void AWeChatPaymentIsUnpaidUntilTheBuyerPays()
        {
            string message = "", transactionID;
            Assert.Equal(1, WeChatPay(ref message, out transactionID));
            Assert.Equal("The buyer has not paid.", message);

            using (WebClient client = new WebClient())
            {
                // The POST body is the trade number, and from then on the same trade is answered
                // paid.
                client.UploadString("http://127.0.0.1:8080/DataExchangeWsNew/WxPay.ashx/paid", tradeNo);
            }
            Assert.Equal(0, WeChatPay(ref message, out transactionID));
            // The transaction ID is "wx" followed by the trade number.
            Assert.Equal("wx" + tradeNo, transactionID);
        }

        [Fact]
        public void AnSQBPaymentIsUnpaidUntilTheBuyerPays()
        {
            SQBPayParameter pay = new SQBPayParameter();
            pay.operateType = SQBPayOperateType.Pay;
            pay.authCode = "134512345678901234";
            pay.outTradNO = tradeNo;
            pay.totalFee = "1250";
            string message = "";
            Assert.Equal(1, SQBPayOnLineHelper.SQBPay(pay, ref message));
            // Contains rather than Equal, since the SQB message only needs to include the text.
            Assert.Contains("The buyer has not paid.", message);

            using (WebClient client = new WebClient())
            {
                client.UploadString("http://127.0.0.1:8080/DataExchangeWsNew/SQBPay.ashx/paid", tradeNo);
            }
            Assert.Equal(0, SQBPayOnLineHelper.SQBPay(pay, ref message));
            // The second pay reuses the same parameter object, and its transactionID is "sqb"
            // followed by the trade number.
            Assert.Equal("sqb" + tradeNo, pay.transactionID);
        }

        [Fact]
        public void AnAlipayPaymentReachesTheGatewayAndIsAnsweredUnpaid()
        {
            AliPayParameter pay = new AliPayParameter();
            pay.operateType = AliPayOperateType.Pay;
            pay.authCode = "284512345678901234";
            pay.body = "sale";
            pay.outTradNO = tradeNo;
            pay.totalFee = "12.50";
            string message = "";
            Assert.Equal(1, AliPayOnLineHelper.AliPay(pay, ref message));
            // Only the start of the message is checked, so any text after "unpaid" passes.
            Assert.StartsWith("unpaid", message);
        }
    }
}
