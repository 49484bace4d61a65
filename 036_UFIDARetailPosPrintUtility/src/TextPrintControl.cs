/*
 * Sends text unchanged to a named printer through RawPrinter, logging the printer name and text
 * first, and logs send errors without rethrowing them.
 */
using System;

namespace UFIDA.Retail.PosPrint.Utility
{
    public class TextPrintControl
    {
        private string printer;

        public string Printer
        {
            get { return printer; }
            set { printer = value; }
        }

        public void Print(string printText)
        {
            // Uses the Printer property, which is null until it is set.
            Print(Printer, printText);
        }

        public void Print(string printer, string printText)
        {
            Logger.WriteLine("打印机名称：" + printer);
            Logger.WriteLine(printText);

            try
            {
                RawPrinter.SendStringToPrinter(printer, printText);
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }
    }
}
