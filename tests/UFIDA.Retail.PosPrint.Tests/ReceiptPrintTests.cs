using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.DataSource;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.RetailPrint;
using Xunit;

namespace UFIDA.Retail.PosPrint.Tests
{
    /// <summary>
    /// The sale receipt as the sale screens print it (PrintReceipt.PrintV2 → PosPrint.PrintReceipt
    /// → PosPrintDocument), with the shipped templates of Data/XML/Template.
    /// </summary>
    public class ReceiptPrintTests
    {
        static ReceiptPrintTests()
        {
            SysPara.AddSysPara("UICultureName", "zh-CN");
            SysPara.AddSysPara("PosPrintDesignVersion", "2");
            SysPara.AddSysPara("DataPath", Path.Combine(Application.StartupPath, "../Data"));
            SysPara.AddSysPara("SysConn", StoreSale.ConnectionString);
            SysPara.AddSysPara("MoneyDecimalDigits", 2);
        }

        /// <summary>The parameters PrintReceipt.SaleBillPrintV2 and PrintV2 hand over.</summary>
        private static Hashtable SaleParameters(string primaryKey)
        {
            Hashtable parameters = new Hashtable();
            parameters.Add("PrimaryKey", primaryKey);
            parameters.Add("SpecialPrinter", "");
            parameters.Add("SpecialTemplate", "");
            parameters.Add("StubName", "");
            parameters.Add("SecondPrimaryKey", "");
            parameters.Add("MoneyFormat", "0.00");
            parameters.Add("PriceFormat", "0.00");
            parameters.Add("QuantityFormat", "0.###");
            parameters.Add("StoreName", "示例便利店");
            parameters.Add("StorePhone", "010-12345678");
            parameters.Add("StoreAddress", "北京路1号");
            parameters.Add("OperatorName", "张三");
            parameters.Add("VipPointFormat", "0");
            parameters.Add("IsFirstPrint", "1");
            return parameters;
        }

        /// <summary>Prints a template on the PDF printer as PrintReceipt.PrintV2 hands it over; the PDF's text.</summary>
        private static string Print(string templateName, string primaryKey, string marker)
        {
            DateTime since = Printers.Now();
            PosPrintArgs args = new PosPrintArgs();
            args.ConnectionString = StoreSale.ConnectionString;
            args.PrinterName = Printers.Pdf;
            args.MultiPrinterNames = "";
            args.TemplateName = templateName;
            args.Parameters = SaleParameters(primaryKey);

            global::UFIDA.Retail.RetailPrint.PosPrint.PrintReceipt(args);

            List<string> prints = Printers.WaitForPrints(since, marker, 1);
            Assert.Single(prints);
            return prints[0];
        }

        [Fact]
        public void SavedSaleReceiptPrintsOnThePosPrinter()
        {
            using (StoreSale sale = new StoreSale())
            {
                string receipt = Print("LSDPrintReceipt", sale.Id, sale.Code);
                foreach (string expected in new[] { "示例便利店", "销售小票", "张三", "2024-05-0610:20:30",
                    "可口可乐", "6901939621257", "23.507.00", "薯片", "18.808.80", "数量合计：3", "金额合计：15.80",
                    "现金20.00", "实收：15.80", "找零：4.20" })
                {
                    Assert.Contains(expected, receipt);
                }
                // The change shows once, as 找零, not again as a negative cash line.
                Assert.DoesNotContain("-4.20", receipt);
            }
        }

        /// <summary>
        /// The payment slip of a sale paid in 收款 (LSDPrintPayment, the 'Payment' data source, keyed by the
        /// payment): the cash taken and the change once.
        /// </summary>
        [Fact]
        public void PaymentSlipShowsTheCashTakenAndTheChangeOnce()
        {
            using (StoreSale sale = new StoreSale())
            {
                string slip = Print("LSDPrintPayment", sale.GatheringId, sale.Code);
                foreach (string expected in new[] { "收款小票", "现金20.00", "实收：15.80", "找零：4.20" })
                {
                    Assert.Contains(expected, slip);
                }
                Assert.DoesNotContain("-4.20", slip);
            }
        }

        /// <summary>
        /// With 小票打印方式 打印控件 (PosPrintDesignVersion 1) the return receipt, the receipts without payment
        /// (收款方式 不开收款单) and the 收款/退款 slips are Data/XML/Template/<name>.xml read by the file name: their
        /// SqlSetting tables fill the control's layout (the fixture's sale stands for the return, its payment for
        /// the refund), the change once.
        /// </summary>
        [Fact]
        public void PrinterControlReceiptsAreLaidOutFromTheirSqlSetting()
        {
            using (StoreSale sale = new StoreSale())
            {
                var receipts = new[]
                {
                    new { Name = "LSDBackPrintReceipt", Key = sale.Id, Expected = new[] { "退货小票", "可口可乐", "现金", "20.00", "4.20" } },
                    new { Name = "LSDPrintReceiptWithoutPayment", Key = sale.Id, Expected = new[] { "销售小票", "可口可乐", "15.80" } },
                    new { Name = "LSDBackPrintReceiptWithoutPayment", Key = sale.Id, Expected = new[] { "退货小票", "薯片", "15.80" } },
                    new { Name = "LSDPrintPayment", Key = sale.GatheringId, Expected = new[] { "收款小票", "现金", "20.00", "15.80", "4.20" } },
                    new { Name = "LSDBackPrintPayment", Key = sale.GatheringId, Expected = new[] { "退款小票", "现金", "20.00" } },
                };
                foreach (var receipt in receipts)
                {
                    string error = "";
                    string layout = UFIDA.Retail.Components.PrintReceipt.GetPrintLSReceiptXML(receipt.Key, receipt.Name, ref error);

                    Assert.Equal("", error);
                    foreach (string expected in receipt.Expected.Concat(new[] { sale.Code }))
                    {
                        Assert.Contains(expected, layout);
                    }
                    Assert.DoesNotContain("-4.20", layout);
                }
            }
        }

        /// <summary>
        /// Text mode lays the receipt out in columns counted as a receipt printer counts them: a
        /// Chinese character takes two. Every label and amount line fills the 48 columns.
        /// </summary>
        [Fact]
        public void TextModeColumnsCountChineseCharactersTwice()
        {
            using (StoreSale sale = new StoreSale())
            {
                TemplateManager.Instance.ReportDataSourceManager = ReportDataSourceManager.Instance;
                TemplateDocument template = new TemplateDocument();
                template.Name = "LSDPrintReceipt";
                template.FileName = TemplateManager.Instance.GetTemplateDocument("LSDPrintReceipt").FileName;
                template.ReportDataSourceManager = ReportDataSourceManager.Instance;
                template.Load();
                Hashtable parameters = SaleParameters(sale.Id);
                foreach (string key in parameters.Keys)
                {
                    template.SetParameter(key, parameters[key]);
                }
                template.SetParameter("PrintCount", 2);
                FillDataContext context = new FillDataContext();
                context.ConnectionString = StoreSale.ConnectionString;

                string[] lines = template.GetPrintText(context).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

                Encoding receiptEncoding = Encoding.GetEncoding(936);
                string[] wanted = { "金额合计：", "实收：", "6901939621257", "重打第2次", "----" };
                foreach (string start in wanted)
                {
                    string line = lines.First(l => l.Contains(start));
                    Assert.Equal(48, receiptEncoding.GetByteCount(line));
                }
                Assert.EndsWith("15.80", lines.First(l => l.StartsWith("金额合计：")));
                Assert.Equal("金额合计：", lines.First(l => l.StartsWith("金额合计：")).Substring(0, 5));
            }
        }

        /// <summary>
        /// With the template's IsMultiPrint, every printer of MultiPrinterNames gets the whole
        /// receipt, not only the main one.
        /// </summary>
        [Fact]
        public void EveryPrinterOfMultiPrinterNamesGetsTheWholeReceipt()
        {
            string marker = "MULTI" + Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper();
            PrintConfig config = new PrintConfig();
            config.IsPosPrint = true;
            config.IsMultiPrint = true;
            config.PrinterName = Printers.Pdf;
            config.MultiPrinterNames = Printers.Pdf + "," + Printers.Pdf2;
            config.PrintFontFamily = "宋体";
            config.PrintFontSize = 9;
            config.LetterWidth = 6.5f;
            DateTime since = Printers.Now();

            new TextPrintControlV2().Print(Printers.Pdf, "小票\r\n" + marker + "\r\n合计 15.80", config);

            List<string> prints = Printers.WaitForPrints(since, marker, 2);
            Assert.Equal(2, prints.Count);
            Assert.All(prints, text => Assert.Contains("合计15.80", text));
        }
    }
}
