/*
 * Prints a block of text line by line on a background thread, first to the configured printer and
 * then to each extra printer named in the configuration. Print stores the text and config. The
 * BackgroundWorker handler then splits the text into lines once and runs a PrintDocument per
 * printer, resetting the shared line index before each extra printer. The page handler chooses POS
 * layout, which writes lines on a single page and stops at a "@@cutpaper" line to cut, or page
 * layout, which breaks pages by height. Characters are placed one at a time on a fixed grid taken
 * from the configured letter widths.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Drawing.Printing;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace UFIDA.Retail.PosPrint.Utility
{
    public class TextPrintControlV2
    {
        public string PrinterName { get { return printerName; } set { printerName = value; } }
        public string PrintText { get { return printText; } set { printText = value; } }
        public string PaperName { get { return paperName; } set { paperName = value; } }
        public PrintConfig PrintConfig { get { return printConfig; } set { printConfig = value; } }

        private string printerName;
        private string printText;
        private string paperName;
        private PrintConfig printConfig;

        private bool needExtraCutPaper = true;

        /// <summary>
        /// Index of the next line in printObjectList, shared by both layouts and carried across
        /// PrintPage calls.
        /// </summary>
        private int printedCount = 0;
        private List<string> printObjectList;


        public TextPrintControlV2()
        { }


        public TextPrintControlV2(string printerName)
        {
            this.PrinterName = printerName;
        }


        public void Print(string printerName, string printText, PrintConfig printConfig)
        {
            this.PrinterName = printerName;
            Print(printText, printConfig);
        }


        /// <summary>
        /// Returns at once; the text is split and printed on the worker thread.
        /// </summary>
        public void Print(string printText, PrintConfig printConfig)
        {
            this.printText = printText;
            this.PrintConfig = printConfig;
            this.PaperName = printConfig.PaperName;

            BackgroundWorker bgw = new BackgroundWorker();
            bgw.DoWork += new DoWorkEventHandler(bgw_DoWork);
            bgw.RunWorkerAsync();
        }


        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            Print();
        }


        private void Print()
        {
            // Lines are built once and reused for every printer.
            CreatePrintObjectList();

            PrintDocument printDocument = PrintHelper.GetPrintDocument(printConfig);

            printDocument.PrintPage += new PrintPageEventHandler(printDocument_PrintPage);
            printDocument.Print();

            // The main printer is always cut after its job, whatever needExtraCutPaper holds.
            PrintHelper.CutPaper(printConfig);

            // 多打印机配置
            if (printConfig.IsMultiPrint)
            {
                // Names are split on commas without trimming; empty entries and the main printer's
                // own name are skipped.
                string[] printers = printConfig.MultiPrinterNames.Split(',');

                foreach (string printerName in printers)
                {
                    if (!string.IsNullOrEmpty(printerName) && printerName != printConfig.PrinterName)
                    {
                        printDocument = PrintHelper.GetPrintDocument(printConfig, printerName);
                        printDocument.PrintPage += new PrintPageEventHandler(printDocument_PrintPage);
                        // Each extra printer starts again from the first line.
                        printedCount = 0;
                        printDocument.Print();

                        if (needExtraCutPaper)
                        {
                            PrintHelper.CutPaper(printConfig, printerName);
                        }
                    }
                }
            }
        }


        // 将字符串数组化为打印对象数组
        private void CreatePrintObjectList()
        {
            printObjectList = new List<string>();

            string tmpPrintText = printText;
            // Collapses runs of line breaks so blank lines are dropped: "a\r\n\r\n\r\nb" becomes
            // "a\r\nb", giving ["a", "b"]. A null text throws here before any printing.
            while (tmpPrintText.Contains("\r\n\r\n"))
            {
                tmpPrintText = tmpPrintText.Replace("\r\n\r\n", "\r\n");
            }

            // StringSplitOptions.None keeps a leading or trailing empty entry, so "a\r\n" yields
            // ["a", ""].
            string[] lines = tmpPrintText.Split(new string[] { "\r\n" }, StringSplitOptions.None);

            foreach (string line in lines)
            {
                printObjectList.Add(line);
            }
        }


        #region Print Page Events
        private void printDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            if (this.printConfig.IsPosPrint)
            {
                PrintPos(e);
            }
            else
            {
                PrintCommon(e);
            }
        }


        private void PrintCommon(PrintPageEventArgs e)
        {
            float width = 0;
            // Despite its name, width holds the printable length down the page: paper width minus
            // side margins when landscape, paper height minus top and bottom margins otherwise.
            if (e.PageSettings.PrinterSettings.DefaultPageSettings.Landscape) //横向
            {
                width = e.PageSettings.PaperSize.Width - e.PageSettings.Margins.Left - e.PageSettings.Margins.Right;//要打印的区域
            }
            else //纵向
            {
                width = e.PageSettings.PaperSize.Height - e.PageSettings.Margins.Top - e.PageSettings.Margins.Bottom;//要打印的区域
            }

            float x = 0; // 设置打印的初始x坐标 
            // Text starts 10 units down, and the fit check counts that offset.
            float y = 10; // 设置打印的初始y坐标 

            Font printFont = GetPrintFont();

            // printedCount carries the position from page to page; each printer starts again at 0.
            while (this.printedCount < printObjectList.Count)
            {
                string line = printObjectList[this.printedCount];

                float heigthOfLine = printFont.GetHeight(e.Graphics);
                // A line that would pass the bottom moves to the next page. With 1000 available
                // and 20-high lines starting at y = 10, the line at y = 970 is the last that fits,
                // so 49 lines go on each page.
                if (y + heigthOfLine > width)
                {
                    e.HasMorePages = true;
                    return;
                }

                DrawLine(line, e.Graphics, x, y);

                y += heigthOfLine;

                this.printedCount++;
            }
        }


        // POS打印
        private void PrintPos(PrintPageEventArgs e)
        {
            bool needPrintCut = false;

            float x = 0; // 设置打印的初始x坐标 
            float y = 10; // 设置打印的初始y坐标 

            Font printFont = GetPrintFont();

            // 打印
            while (this.printedCount < printObjectList.Count)
            {
                string line = printObjectList[this.printedCount];

                // Case-insensitive match on the whole line. The marker is not consumed, so
                // printedCount stays on it, and since PrintPos never asks for another page, lines
                // after it are not drawn.
                if (string.Compare(line, "@@cutpaper", true) == 0)
                {
                    needPrintCut = true;
                    break;
                }

                float heigthOfLine = printFont.GetHeight(e.Graphics);
                DrawLine(line, e.Graphics, x, y);
                y += heigthOfLine;

                this.printedCount++;
            }

            // Reserves LinesBeforeCut line heights of blank space below the text; drawing "\r\n"
            // leaves no visible mark.
            for (int i = 0; i < printConfig.LinesBeforeCut; i++)
            {
                e.Graphics.DrawString("\r\n", printFont, new SolidBrush(Color.Black), x, y);
                y += printFont.GetHeight(e.Graphics);
            }

            if (needPrintCut)
            {
                // The cut for this printer is sent here, so Print skips its extra cut for the
                // printers that follow.
                needExtraCutPaper = false;
                PrintHelper.CutPaper(printConfig, e.PageSettings.PrinterSettings.PrinterName);
            }
        }


        private Font GetPrintFont()
        {
            // Starts with the POS size and swaps in CommonPrintFontSize for page layout.
            Font printFont = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.PrintFontSize);
            if (!printConfig.IsPosPrint) {
                printFont = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.CommonPrintFontSize);
            }

            return printFont;
        }


        private void DrawLine(string line, Graphics graphics, float x, float y)
        {
            // Each call creates its own font and brush; characters are drawn singly so spacing
            // follows the configured width, not the font's metrics.
            Font printFont = GetPrintFont();
            SolidBrush drawBrush = new SolidBrush(Color.Black);

            float commonLetterWidth = GetLetterWidth(); 

            foreach (char c in line)
            {
                graphics.DrawString(c.ToString(), printFont, drawBrush, x, y);

                // Characters that take more than one byte in the Chinese code page (GBK), such as
                // CJK characters, are given two cells. For example, with a width of 6, "a中"
                // advances 6 + 12 = 18.
                if (System.Text.Encoding.GetEncoding(936).GetByteCount(c.ToString()) == 1)
                {
                    x += commonLetterWidth;
                }
                else
                {
                    x += commonLetterWidth * 2;
                }
            }
        }


        private float GetLetterWidth()
        {
            // POS layout uses LetterWidth and page layout CommonLetterWidth; DrawLine doubles it
            // for wide characters.
            float commonLetterWidth = PrintConfig.LetterWidth;
            if (!printConfig.IsPosPrint)
            {
                commonLetterWidth = PrintConfig.CommonLetterWidth;
            }

            return commonLetterWidth;
        }
        #endregion
    }
}
