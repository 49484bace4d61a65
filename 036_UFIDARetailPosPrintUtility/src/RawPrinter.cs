/*
 * SendBytesToPrinter picks its route by platform. On Windows NT it opens the printer, starts a
 * one-page RAW document and writes all the bytes in one call, succeeding only if every byte was
 * accepted. On other platforms it pipes the bytes into an lp process and takes success from the
 * exit code. Each call is a separate print job, so commands that must stay together have to be
 * joined into one array first.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;

namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// Sends bytes to a printer as they are, as one raw print job: through the Windows spooler,
    /// elsewhere through CUPS (lp with the raw option). Text goes in the printer's Chinese code
    /// page (GBK).
    /// </summary>
    public class RawPrinter
    {
        /// <summary>
        /// Matches the Unicode DOC_INFO_1 layout that StartDocPrinter takes at level 1. A null
        /// pOutputFile sends the job to the printer rather than to a file.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class DOCINFO
        {
            public string pDocName;
            public string pOutputFile;
            public string pDataType;
        }

        [DllImport("winspool.drv", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool OpenPrinter(string pPrinterName, out IntPtr phPrinter, IntPtr pDefault);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool ClosePrinter(IntPtr hPrinter);

        [DllImport("winspool.drv", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool StartDocPrinter(IntPtr hPrinter, int level, [In] DOCINFO pDocInfo);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool EndDocPrinter(IntPtr hPrinter);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool StartPagePrinter(IntPtr hPrinter);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool EndPagePrinter(IntPtr hPrinter);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool WritePrinter(IntPtr hPrinter, byte[] pBytes, int dwCount, out int dwWritten);

        public static bool SendStringToPrinter(string printerName, string text)
        {
            return SendBytesToPrinter(printerName, Encoding.GetEncoding(936).GetBytes(text));
        }

        public static bool SendBytesToPrinter(string printerName, byte[] bytes)
        {
            // Any platform other than Win32NT, such as Unix, goes through CUPS.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return SendBytesThroughCups(printerName, bytes);
            }
            IntPtr printer;
            // A printer that cannot be opened, such as one with a wrong name, gives false without
            // throwing.
            if (!OpenPrinter(printerName, out printer, IntPtr.Zero))
            {
                return false;
            }
            bool written = false;
            try
            {
                DOCINFO docInfo = new DOCINFO();
                docInfo.pDocName = "POS";
                // The RAW data type makes the spooler pass the bytes on unchanged, so the ESC/POS
                // commands arrive as written.
                docInfo.pDataType = "RAW";
                if (StartDocPrinter(printer, 1, docInfo))
                {
                    if (StartPagePrinter(printer))
                    {
                        int count;
                        // A partial write counts as failure even when WritePrinter itself returns
                        // true.
                        written = WritePrinter(printer, bytes, bytes.Length, out count) && count == bytes.Length;
                        EndPagePrinter(printer);
                    }
                    // The document is ended whenever it was started, even if the page could not be
                    // started.
                    EndDocPrinter(printer);
                }
            }
            finally
            {
                // The printer handle is closed even when a call in the try block throws.
                ClosePrinter(printer);
            }
            return written;
        }

        private static bool SendBytesThroughCups(string printerName, byte[] bytes)
        {
            // Without a printer name, lp uses its default destination. "-o raw" keeps CUPS from
            // filtering the bytes, and the name is wrapped in quotes inside the argument string.
            ProcessStartInfo startInfo = new ProcessStartInfo("lp", (string.IsNullOrEmpty(printerName) ? "" : "-d \"" + printerName + "\" ") + "-o raw");
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardInput = true;
            startInfo.RedirectStandardOutput = true;
            using (Process process = Process.Start(startInfo))
            {
                process.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
                process.StandardInput.Close();
                // lp's output is read and discarded so that it cannot fill the redirected pipe
                // while the process is being waited on.
                process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                // Closing standard input marks the end of the data. Only lp's exit code decides
                // the result.
                return process.ExitCode == 0;
            }
        }
    }
}
