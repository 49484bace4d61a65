using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace UFIDA.Retail.PosPrint.Tests
{
    /// <summary>
    /// The CUPS PDF printers (.ci/run): each job becomes a PDF file in the user's PDF folder; this
    /// finds the new ones that hold a text and reads their text with pdftotext.
    /// </summary>
    internal static class Printers
    {
        public const string Pdf = "PDF";
        public const string Pdf2 = "PDF2";

        private static string Folder
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF"); }
        }

        public static DateTime Now()
        {
            Directory.CreateDirectory(Folder);
            return DateTime.Now.AddSeconds(-1);
        }

        /// <summary>
        /// The texts (white space removed) of the PDFs written since <paramref name="since"/> that
        /// contain <paramref name="marker"/>, once <paramref name="count"/> of them are there or
        /// the time is up.
        /// </summary>
        public static List<string> WaitForPrints(DateTime since, string marker, int count)
        {
            List<string> texts = new List<string>();
            Dictionary<string, string> read = new Dictionary<string, string>();
            for (int i = 0; i < 120 && texts.Count < count; i++)
            {
                Thread.Sleep(500);
                foreach (string file in Directory.GetFiles(Folder, "*.pdf").Where(f => File.GetLastWriteTime(f) >= since && !read.ContainsKey(f)))
                {
                    string text = PdfText(file);
                    if (text == null) continue;
                    read[file] = text;
                    if (text.Contains(marker)) texts.Add(text);
                }
            }
            return texts;
        }

        private static string PdfText(string file)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo("pdftotext", "-layout -enc UTF-8 \"" + file + "\" -");
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardOutput = true;
            startInfo.StandardOutputEncoding = System.Text.Encoding.UTF8;
            using (Process process = Process.Start(startInfo))
            {
                string text = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return process.ExitCode == 0 ? Regex.Replace(text, @"\s+", "") : null;
            }
        }
    }
}
