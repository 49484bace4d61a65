/*
 * Holds the header values and detail lines for one electronic invoice request and serializes them
 * in ToString into the XML filter document sent to the online service. For a sale, ToString builds
 * a list of line objects inside a CDATA section. A discounted detail becomes a pair of lines, and
 * price-plus-tax and tax totals are accumulated for the header. For any other operation type, only
 * the type, store, account and voucher ID are sent. InvoiceDetail is a plain field container that
 * the online helper fills for each detail row.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Business.Common
{
    /// <summary>
    /// 开票参数
    /// </summary>
    public class InvoiceParameter
    {
        #region Fields

        #region 开发票根据操作类型生成数据格式

        /// <summary>
        /// InvoiceOnlineHelper sets unsaled for returns. ToString casts the value to int for the
        /// fintType filter.
        /// </summary>
        public InvoiceOperateType operateType = InvoiceOperateType.saled;

        #endregion

        #region 开发票输入数据 注意，传参的时候可能会有null值
        /// <summary>
        /// 传入零售日记单据主键

        /// </summary>
        public string fchrRetailVouchID = String.Empty;

        /// <summary>
        /// 零售单编码
        /// </summary>
        public string fchrcode = String.Empty;

        /// <summary>
        /// Has no initializer and stays null until set; string.Format renders a null as empty text.
        /// </summary>
        public string fdtmdate;

        /// <summary>
        /// Derived by the helper as the voucher date plus the eInvoiceAllowTime days.
        /// </summary>
        public string fdtmInvalidDate;
        /// <summary>
        /// 制单人

        /// </summary>
        public string fchrMaker = String.Empty;
        /// <summary>
        /// 备注

        /// </summary>
        public string fchrMemo = String.Empty;
        /// <summary>
        /// 明细

        /// </summary>
        public List<InvoiceDetail> invoiceDetailInfo;

        /// <summary>
        /// 发票类型

        /// </summary>
        public string fchrFPLX = String.Empty;

        #endregion

        #endregion

        #region 生成上传格式

        /// <summary>
        /// 按操作类型生成上传管理端的电子发票数据，开票时附带明细，退票时只传单据主键
        /// </summary>
        public override string ToString()
        {
            string result = string.Empty;
            // Only sales get detail content and totals.
            if (operateType == InvoiceOperateType.saled)
            {
                double totalAmount = 0;//价税合计
                double totalTax = 0;//合计税额
                StringBuilder content = new StringBuilder();
                // When the list is null, the content stays empty and all three totals are 0.
                if (invoiceDetailInfo != null)
                {
                    string cdata = "<![CDATA[";
                    StringBuilder items = new StringBuilder();
                    // lineNo is 1-based. It advances once per detail and once more for each
                    // discount pair, so a skipped detail still uses up a number.
                    int lineNo = 0;
                    foreach (InvoiceDetail detail in invoiceDetailInfo)
                    {
                        lineNo++;
                        Logger.WriteLine("电子发票组织消息时候税率：" + detail.SL.ToString());
                        string item = string.Empty;
                        // Equal quote price and XMDJ, compared as exact doubles, mean the line has
                        // no discount.
                        if (detail.flotQuotePrice == detail.XMDJ)
                        {
                            //无折扣，正常行
                            if (detail.flotMoney - detail.flotCardApportion - detail.flotGiftApportion > 0)
                            {
                                // Only details whose flotMoney minus card and gift apportions is
                                // positive are emitted. XMJSHJ 100 with card 20 and gift 0 is sent
                                // as 80.
                                item += "{";
                                item += string.Format("\"FPHXZ\": \"{0}\",\"CHBM\": \"{1}\", \"XMMC\": \"{2}\",\"GGXH\": \"{3}\",  \"DW\": \"{4}\",\"XMSL\": \"{5}\", \"XMJSHJ\": \"{6}\",\"SL\": \"{7}\",\"SPBM\": \"{8}\"  ",
                                    "0", detail.CHBM, detail.XMMC, detail.GGXH, detail.DW, detail.XMSL,
                                    detail.XMJSHJ - detail.flotCardApportion - detail.flotGiftApportion,
                                    detail.SL, detail.SPBM);
                                item += "},";
                                items.Append(item);
                                totalAmount = totalAmount + detail.XMJSHJ - detail.flotCardApportion - detail.flotGiftApportion;
                            }
                        }
                        else
                        {
                            //有折扣，被折扣行加折扣行
                            if (detail.flotMoney - detail.flotCardApportion - detail.flotGiftApportion > 0)
                            {
                                item = string.Empty;
                                item += "{";
                                // The discounted line has FPHXZ "2", HH set to lineNo and ZKHHH
                                // set to lineNo + 1, which is the HH of the discount line that
                                // follows.
                                item += string.Format("\"FPHXZ\": \"{0}\",\"CHBM\": \"{1}\", \"XMMC\": \"{2}\",\"GGXH\": \"{3}\",  \"DW\": \"{4}\",\"XMSL\": \"{5}\", \"XMJSHJ\": \"{6}\",\"SL\": \"{7}\",\"SPBM\": \"{8}\",  \"HH\": \"{9}\", \"ZKHHH\": \"{10}\" ",
                                    "2", detail.CHBM, detail.XMMC, detail.GGXH, detail.DW, detail.XMSL,
                                    detail.XMJSHJ - detail.flotCardApportion - detail.flotGiftApportion,
                                    detail.SL, detail.SPBM, lineNo, lineNo + 1);
                                item += "},";
                                items.Append(item);
                                lineNo++;

                                item = string.Empty;
                                item += "{";
                                // The discount line has FPHXZ "1" and the amount -(XMJSHJ * (1 -
                                // XMDJ / flotQuotePrice)). XMJSHJ 100, XMDJ 80 and quote price 100
                                // give -20.
                                item += string.Format("\"FPHXZ\": \"{0}\", \"XMMC\": \"{1}\", \"SL\": \"{2}\", \"XMJSHJ\": \"{3}\",  \"HH\": \"{4}\" ,\"SPBM\": \"{5}\" ",
                                    "1", detail.XMMC, detail.SL,
                                    -(detail.XMJSHJ * (1 - detail.XMDJ / detail.flotQuotePrice)),
                                    lineNo, detail.SPBM);
                                item += "},";
                                items.Append(item);
                                // Continuing the example with card 20: 100 * 0.8 - 20 - 0 = 60,
                                // which matches the two emitted amounts, 80 and -20.
                                totalAmount = totalAmount + detail.XMJSHJ * (detail.XMDJ / detail.flotQuotePrice) - detail.flotCardApportion - detail.flotGiftApportion;
                            }
                        }
                        // SE is added for every detail, including those skipped by the
                        // positive-amount test.
                        totalTax += detail.SE;
                    }
                    // TrimEnd removes the trailing comma, so the CDATA holds comma-separated
                    // objects with no enclosing brackets.
                    cdata = cdata + items.ToString().TrimEnd(',') + "]]>";
                    content.Append(cdata);
                }
                // Placeholder 9 is the price-plus-tax total, 10 is that total minus tax, 11 is the
                // tax total and 12 is the CDATA content.
                string saledFormat = "<Root>\r\n                                              <data>\r\n                                                <Filter>\r\n                                                    <MyFilter Field='fintType' Value='{0}'></MyFilter>\r\n                                                    <MyFilter Field='fchrStoreDefineID' Value='{1}'></MyFilter>\r\n                                                    <MyFilter Field='AccountID' Value='{2}'></MyFilter>\r\n                                                    <MyFilter Field='fchrRetailVouchID' Value='{3}'></MyFilter>\r\n                                                    <MyFilter Field='fchrCode' Value='{4}'></MyFilter>\r\n                                                    <MyFilter Field='fdtmDate' Value='{5}'></MyFilter>\r\n                                                    <MyFilter Field='fdtmInvalidDate' Value='{6}'></MyFilter>\r\n                                                    <MyFilter Field='SKR' Value='{7}'></MyFilter>\r\n                                                    <MyFilter Field='BZ' Value='{8}'></MyFilter>\r\n                                                    <MyFilter Field='JSHJ' Value='{9}'></MyFilter>\r\n                                                    <MyFilter Field='HJJE' Value='{10}'></MyFilter>\r\n                                                    <MyFilter Field='HJSE' Value='{11}'></MyFilter>\r\n                                                    <MyFilter Field='Content' Expression='=' LMark='' Value='' RMark=''>\r\n                                                    {12}\r\n                                                    </MyFilter>\r\n                                                    <MyFilter Field='FPLX' Value='{13}'></MyFilter>\r\n                                                </Filter>\r\n                                              </data>\r\n                                            </Root>";
                // A totalAmount of 60 with a totalTax of 7.8 sends JSHJ 60, HJJE 52.2 and HJSE
                // 7.8.
                result = string.Format(saledFormat,
                    ((int)operateType).ToString(),
                    Tools.GetStringSysPara("StoreId"),
                    Tools.GetStringSysPara("AccountId"),
                    fchrRetailVouchID,
                    fchrcode,
                    fdtmdate,
                    fdtmInvalidDate,
                    fchrMaker,
                    fchrMemo,
                    totalAmount.ToString(),
                    (totalAmount - totalTax).ToString(),
                    totalTax.ToString(),
                    content.ToString(),
                    fchrFPLX);
            }
            else
            {
                // The non-sale document carries only identifying fields, with no lines or totals.
                string unsaledFormat = "<Root>\r\n                                              <data>\r\n                                                <Filter>\r\n                                                    <MyFilter Field='fintType' Value='{0}'></MyFilter>\r\n                                                    <MyFilter Field='fchrStoreDefineID' Value='{1}'></MyFilter>\r\n                                                    <MyFilter Field='AccountID' Value='{2}'></MyFilter>\r\n                                                    <MyFilter Field='fchrRetailVouchID' Value='{3}'></MyFilter>\r\n                                                </Filter>\r\n                                              </data>\r\n                                            </Root>";
                result = string.Format(unsaledFormat,
                    ((int)operateType).ToString(),
                    Tools.GetStringSysPara("StoreId"),
                    Tools.GetStringSysPara("AccountId"),
                    fchrRetailVouchID);
            }
            // The whole XML, including any line content, is logged before encryption.
            Logger.WriteLine("上传电子发票信息：" + result);
            return result;
        }

        #endregion
    }


    /// <summary>
    /// 明细字段
    /// </summary>
    public class InvoiceDetail
    {
        public int FPHXZ;
        public string CHBM;
        public string XMMC;
        public string GGXH;
        public string DW;
        public double XMSL;
        /// <summary>
        /// ToString compares this with flotQuotePrice to decide whether a discount line is needed.
        /// </summary>
        public double XMDJ;

        /// <summary>
        /// The helper sets both XMJE and XMJSHJ to flotMoney plus flotdiscount.
        /// </summary>
        public double XMJE;
        public double XMJSHJ;
        /// <summary>
        /// SL is a fraction, and SE is flotMoney times SL.
        /// </summary>
        public double SL;
        public double SE;
        /// <summary>
        /// The helper stores the row index in both fields. ToString writes its own lineNo values
        /// instead.
        /// </summary>
        public string HH;
        public string ZKHHH;
        public string SPBM;
        public string ZXBM;
        public int YHZCBS;
        public string LSLBS;
        public string ZZSTSGL;

        /// <summary>
        /// The two apportion amounts are subtracted from each emitted amount and from the total. A
        /// positive flotMoney minus both apportions decides whether the line is sent.
        /// </summary>
        public double flotQuotePrice;//报价价格
        public double flotCardApportion;//卡券金额
        public double flotGiftApportion;//赠品卡券金额
        public double flotMoney;//金额
    }
}
