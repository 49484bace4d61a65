using System;
using System.Drawing.Printing;

namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// The print document the print controls draw on, set up from the print configuration, and
    /// the paper cut after a receipt.
    /// </summary>
    public class PrintHelper
    {
        public static PrintDocument GetPrintDocument(PrintConfig printConfig)
        {
            return GetPrintDocument(printConfig, printConfig.PrinterName);
        }

        /// <summary>
        /// An empty printer name leaves the system's default printer. A configured paper name picks
        /// that paper of the printer; with IsUsePaperHeight the page is PaperHeight high.
        /// </summary>
        public static PrintDocument GetPrintDocument(PrintConfig printConfig, string printerName)
        {
            PrintDocument printDocument = new PrintDocument();
            if (!string.IsNullOrEmpty(printerName))
            {
                printDocument.PrinterSettings.PrinterName = printerName;
            }
            if (!string.IsNullOrEmpty(printConfig.PaperName))
            {
                foreach (PaperSize paperSize in printDocument.PrinterSettings.PaperSizes)
                {
                    if (paperSize.PaperName == printConfig.PaperName)
                    {
                        printDocument.DefaultPageSettings.PaperSize = paperSize;
                        break;
                    }
                }
            }
            if (printConfig.IsUsePaperHeight)
            {
                PaperSize current = printDocument.DefaultPageSettings.PaperSize;
                printDocument.DefaultPageSettings.PaperSize = new PaperSize(current.PaperName, current.Width, printConfig.PaperHeight);
            }
            return printDocument;
        }

        public static void CutPaper(PrintConfig printConfig)
        {
            CutPaper(printConfig, printConfig.PrinterName);
        }

        /// <summary>
        /// Receipt printers only: sends the configured cut command to the printer as a raw job. A
        /// failure is logged and does not stop the printing.
        /// </summary>
        public static void CutPaper(PrintConfig printConfig, string printerName)
        {
            if (!printConfig.IsPosPrint || printConfig.CutCommand == null || printConfig.CutCommand.Length == 0)
            {
                return;
            }
            try
            {
                RawPrinter.SendBytesToPrinter(printerName, printConfig.CutCommand);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
    }
}
