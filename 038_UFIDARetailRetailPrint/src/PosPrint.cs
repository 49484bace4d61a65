/*
 * Exposes static entry points for point-of-sale printing. It reads the configured printer name
 * from system parameters. It sends a prepared receipt string to the print control singleton and
 * reports the outcome as an integer code. It prints a template-based document built from a
 * PosPrintArgs, and it opens the cash drawer. PosPrintArgs only carries values into PrintReceipt,
 * which copies them onto a new PosPrintDocument before printing.
 */
using System;
using System.Drawing.Printing;
using System.Collections;

using System.IO;
using System.Diagnostics;
namespace UFIDA.Retail.RetailPrint
{
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;
    using UFIDA.Retail.PosPrint.Common;
    using UFIDA.Retail.PosPrint.Interfaces;
    using UFIDA.Retail.PosPrint.DataSource;

    /// <summary>
    /// 标签打印类
    /// 对外提供规范的格式
    /// </summary>
    public class PosPrint
    {
        /// <summary>
        /// 获取打印机类型(打印机名称)
        /// </summary>
        /// <returns> 所设置打印机类型 </returns>
        public static string PrintName()
        {
            string posPrintName = SysPara.GetString("PosPrintName"); //打印机名称
            return posPrintName;
        }

        /// <summary>
        /// 打印流水小票
        /// </summary>
        public static int PrintLSDReceipt(string sRet)
        {
            // The control file is looked for in the application's base directory, and its absence
            // returns -1 before the text or printer is checked.
            string printControlPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory,@"UFPOSPrintCtl.ocx");

            if (!File.Exists(printControlPath))
            {
                return -1;
            }
            // Text that is null or only whitespace, such as "   " which trims to length 0, returns
            // -4.
            if (sRet == null || sRet.Trim().Length <= 0)
            {
                return -4;
            }
            string sPrintName = SysPara.GetString("PosPrintName");
            Trace.WriteLine(string.Format(UFIDA_Retail_RetailPrint.RES_STR_INFO_0018, sPrintName));
            //没有设置打印机
            if (sPrintName == "")
            {
                return -5;
            }
            // Return codes are 1 on success, 0 when the print control throws (the message is
            // logged), and the negative codes above for failed preconditions.
            try
            {
                Trace.WriteLine(sRet);
                PrintControl.Instance.NoStubPOSPrint(sRet);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
                return 0;
            }
            return 1;
        }


        public static void PrintReceipt(PosPrintArgs args)
        {
            // A new document is built on each call, so no settings carry over between receipts.
            PosPrintDocument report = new PosPrintDocument();
            report.ConnectionString = args.ConnectionString;
            report.ReportDataSourceManager = ReportDataSourceManager.Instance;
            report.PrinterName = args.PrinterName;
            // The checks short-circuit, so a null table or missing "SpecialPrinter" key keeps
            // args.PrinterName, and only a non-empty value overrides it.
            if (args.Parameters != null
                && args.Parameters["SpecialPrinter"] != null
                && Tools.GetStringColumnValue(args.Parameters["SpecialPrinter"]).Length > 0)
            {
                report.PrinterName = Tools.GetStringColumnValue(args.Parameters["SpecialPrinter"]);
            }
            report.MultiPrinterNames = args.MultiPrinterNames;
            report.TemplateName = args.TemplateName;
            ////此处影响打印-----------------------------------------------
            report.Parameters.Clear();
            // Every entry is copied, including "SpecialPrinter", after the document's own
            // parameters are cleared.
            if (args.Parameters != null)
            {
                foreach (string key in args.Parameters.Keys)
                {
                    report.Parameters.Add(key, args.Parameters[key]);
                }
            }

            // Printing happens only after the printer, template and parameters are all assigned.
            report.Print();
        }

        /// <summary>
        /// 直接打开钱箱。
        /// </summary>
        public static void ESCOpenCashbox()
        {
            // The drawer is opened through a fresh document, with no printer name or template set.
            PosPrintDocument report = new PosPrintDocument();
            report.ESCOpenCashbox();
        }
    }

    /// <summary>
    /// Plain holder whose fields start as null; PrintReceipt tolerates a null Parameters table.
    /// </summary>
    public class PosPrintArgs
    {
        private string templateName;
        private string printerName;
        private string multiPrinterNames;
        private string connectionString;
        private Hashtable parameters;

        public string TemplateName
        {
            get { return templateName; }
            set { templateName = value; }
        }

        public string PrinterName
        {
            get { return printerName; }
            set { printerName = value; }
        }

        public string MultiPrinterNames
        {
            get { return multiPrinterNames; }
            set { multiPrinterNames = value; }
        }

        public string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value; }
        }

        public Hashtable Parameters
        {
            get { return parameters; }
            set { parameters = value; }
        }
    }

    enum PrintOperationType
    {
        /// <summary>
        /// 打印。
        /// </summary>
        Print = 0,
        /// <summary>
        /// 打印预览。
        /// </summary>
        PrintPreview = 1,
        /// <summary>
        /// 页面设置。
        /// </summary>
        PageSetup = 2,
        /// <summary>
        /// 打印文档配置。
        /// </summary>
        PrintDialog = 3,
        /// <summary>
        /// 打印到文件。
        /// </summary>
        PrintToFile = 4
    }
}
