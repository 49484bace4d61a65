/*
 * Sends receipt text to a printer through a native DLL at a fixed path. Print(string) first
 * collapses blank lines and pads the end of the text. It then calls OpenPrinter and PrintText on
 * the caller's thread and runs BeginPrint on a BackgroundWorker. ClosePrinterEx runs only in that
 * worker's completion handler, so the order is always open, text, begin, close. Each native status
 * is written to Trace, and exceptions are caught and traced rather than passed to the caller.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Diagnostics;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Utility
{

    /// <summary>
    /// 烁点pos打印机封装
    /// </summary>
    public class DIGIPrintControl
    {
        /// <summary>
        /// All four imports load the DLL from this absolute path and marshal strings as ANSI, so
        /// text reaches native code in the system ANSI code page.
        /// </summary>
        [DllImport(@"C:\WINDOWS\digi\pos_ad_dll.dll", CharSet=CharSet.Ansi, EntryPoint="PrintText")]
        public extern static int PrintText(string str, int FontSize);

        [DllImport(@"C:\WINDOWS\digi\pos_ad_dll.dll", CharSet=CharSet.Ansi, EntryPoint="BeginPrint")]
        public extern static int BeginPrint();

        [DllImport(@"C:\WINDOWS\digi\pos_ad_dll.dll", CharSet=CharSet.Ansi, EntryPoint="OpenPrinter")]
        public extern static int OpenPrinter();

        [DllImport(@"C:\WINDOWS\digi\pos_ad_dll.dll", CharSet=CharSet.Ansi, EntryPoint="ClosePrinterEx")]
        public extern static int ClosePrinterEx();

        /// <summary>
        /// 创建烁点POS 打印机实例
        /// </summary>
        public DIGIPrintControl()
        {
        }

        /// <summary>
        /// POS小票打印实现。
        /// </summary>
        public void Print(string printText)
        {
            // A null printText fails at Contains, which is caught below, so the printer is never
            // opened in that case.
            try
            {
                // The loop is needed because one Replace pass can leave new pairs: "\r\n\r\n\r\n"
                // becomes "\r\n\r\n" after the first pass and "\r\n" after the second.
                while (printText.Contains("\r\n\r\n"))
                {
                    printText = printText.Replace("\r\n\r\n", "\r\n");
                }
                // Eleven space-only lines are added after the collapse, so the blank-line loop
                // cannot merge them away.
                printText = printText + "  \r\n  \r\n  \r\n  \r\n  \r\n   \r\n  \r\n  \r\n  \r\n  \r\n  \r\n";
                Trace.WriteLine(printText);
                int nStatus = OpenPrinter();
                Trace.WriteLine("OpenPrinter:" + nStatus);
                // Font size is fixed at 8. Any status other than the one checked below is only
                // traced.
                nStatus = PrintText(printText, 8);
                Trace.WriteLine("PrintText:" + nStatus);
                if (nStatus == 244)//--缺纸
                    RetailMessageBox.ShowWarning("打印小票失败，请检查电子秤是否存在缺纸等问题。");

                // A new worker is created on every call. BeginPrint runs off the calling thread,
                // and closing waits for it to return.
                BackgroundWorker bgw = new BackgroundWorker();
                bgw.DoWork += new DoWorkEventHandler(bgw_DoWork);
                bgw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgw_RunWorkerCompleted);
                bgw.RunWorkerAsync();
            }
            catch (Exception err)
            {
                Trace.WriteLine("public void Print(string printText)");
                Trace.WriteLine(err.Message);
                Trace.WriteLine(err.Source);
                Trace.WriteLine(err.StackTrace);
            }
        }

        /// <summary>
        /// Runs after bgw_DoWork finishes. It is the only place ClosePrinterEx is called.
        /// </summary>
        void bgw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                int nStatus = ClosePrinterEx();
                Trace.WriteLine("ClosePrinterEx:" + nStatus);
            }
            catch (Exception err)
            {
                Trace.WriteLine("bgw_RunWorkerCompleted");
                Trace.WriteLine(err.Message);
                Trace.WriteLine(err.Source);
                Trace.WriteLine(err.StackTrace);
            }
        }

        void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            Print();
        }

        /// <summary>
        /// This parameterless overload is separate from the public Print(string). It only starts
        /// the job that the earlier calls prepared.
        /// </summary>
        private void Print()
        {
            try
            {
                int nStatus = BeginPrint();
                Trace.WriteLine("BeginPrint:" + nStatus);
            }
            catch (Exception err)
            {
                Trace.WriteLine("private void Print()");
                Trace.WriteLine(err.Message);
                Trace.WriteLine(err.Source);
                Trace.WriteLine(err.StackTrace);
            }
        }

    }
}
