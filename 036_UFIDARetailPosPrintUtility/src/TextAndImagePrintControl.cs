/*
 * Prints a mixed list of images and text strings on a background thread, using PrintDocument
 * objects from PrintHelper, then cuts the paper and can repeat the job on more printers.
 * Print(list, config) stores the list and config in fields and starts a BackgroundWorker whose
 * handler runs the private Print(), so callers return before printing ends and errors are only
 * logged. A string that holds a "#paging" marker is split, and each piece is printed as its own
 * job. The remaining items are flattened into printObjectList and drawn by the shared PrintPage
 * handler. Text is drawn one character at a time at a fixed pitch, and POS and ordinary printers
 * use separate font and width settings.
 */
using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;

namespace UFIDA.Retail.PosPrint.Utility
{
    public class TextAndImagePrintControl
    {
        private string printerName;

        public string PrinterName
        {
            get { return printerName; }
            set { printerName = value; }
        }

        /// <summary>
        /// Holds the list passed to Print by reference, so the private Print clears and refills the
        /// caller's own list. PrintPos also reads it directly.
        /// </summary>
        private List<Object> printImage;
        public List<object> PrintTextAndImageList
        {
            get { return printImage; }
            set { printImage = value; }
        }

        private string paperName;
        public string PaperName
        {
            get { return paperName; }
            set { paperName = value; }
        }

        private PrintConfig printConfig;
        public PrintConfig PrintConfig
        {
            get { return printConfig; }
            set { printConfig = value; }
        }

        /// <summary>
        /// Index into printObjectList of the next item PrintCommon will draw. It is kept between
        /// PrintPage calls so a multi-page job resumes where the last page stopped, and it must be
        /// reset to 0 before each new job.
        /// </summary>
        private int printedCount = 0;


        public TextAndImagePrintControl()
        {
        }

        public TextAndImagePrintControl(string printerName)
        {
            this.PrinterName = printerName;
        }

        public void Print(string printerName, List<object> printTextAndImageList, PrintConfig printConfig)
        {
            this.PrinterName = printerName;

            this.Print(printTextAndImageList, printConfig);
        }

        public void Print(List<Object> printObjectList, PrintConfig printConfig)
        {
            //printTextAndImageList中的对象如果是图片(Image)则直接打印，如果是字符串(String)则需要按照一定的格式进行排版打印

            this.PrintTextAndImageList = printObjectList;
            this.PrintConfig = printConfig;
            this.PaperName = printConfig.PaperName;
            // No RunWorkerCompleted handler is attached, so nothing reports when printing finishes
            // or whether it worked.
            BackgroundWorker bgw = new BackgroundWorker();
            bgw.DoWork += new DoWorkEventHandler(bgw_DoWork);
            bgw.RunWorkerAsync();
        }

        void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                Print();
            }
            catch (Exception ex)
            {
                // Only the message is logged, and the exception never reaches the caller, which
                // has already returned.
                Logger.WriteLine(ex.Message);
            }
        }


        private void Print()
        {
            // Copies the items and empties PrintTextAndImageList so it can be refilled with only
            // what the final job prints: images and strings without a paging marker.
            List<Object> _printObjectList = new List<Object>();
            _printObjectList.AddRange(PrintTextAndImageList);
            PrintTextAndImageList.Clear();

            foreach (var printItem in _printObjectList)
            {
                if (printItem is Image)
                {
                    PrintTextAndImageList.Add(printItem);
                }
                else if (printItem is string)
                {
                    string content = printItem.ToString();
                    // A string whose marker is at index 0 fails this test and is added unchanged
                    // in the else branch.
                    if (content.IndexOf("#paging") > 0)
                    {
                        // Example: for "A#paging\r\nB" the separator is "#paging\r\n", so the
                        // split gives "A" and "B", and each is printed as its own job.
                        string tempContent = this.Substring(content);
                        var lines = content.Split(new string[] { tempContent }, StringSplitOptions.None);

                        foreach (var line in lines)
                        {
                            // A later marker line whose text differs from the separator is not
                            // split on. This removes only the marker word from such a line.
                            string pageContent = line.Replace("#paging", "");
                            PrintTextAndImageList.Add(pageContent);
                            // Each piece gets a new document. In POS mode the handler draws
                            // PrintTextAndImageList, which holds only this piece at this point.
                            PrintDocument imagePrintDocument = PrintHelper.GetPrintDocument(printConfig);
                            imagePrintDocument.PrintPage += new PrintPageEventHandler(imagePrintDocument_PrintPage);
                            imagePrintDocument.Print();
                            // Cleared after each piece so pieces do not build up, which also means
                            // paged strings never reach the final job below.
                            PrintTextAndImageList.Clear();

                            if (printConfig.IsPosPrint)
                            {
                                Thread.Sleep(1200);
                            }
                        }
                    }
                    else
                    {
                        PrintTextAndImageList.Add(content);
                    }
                }
            }

            if (PrintTextAndImageList.Count > 0)
            {
                // Flattens the remaining items into printObjectList, which PrintCommon pages
                // through. PrintPos reads PrintTextAndImageList instead.
                CreatePrintObjectList();
                PrintDocument receiptPrintDocument = PrintHelper.GetPrintDocument(printConfig);
                receiptPrintDocument.PrintPage += new PrintPageEventHandler(imagePrintDocument_PrintPage);
                printedCount = 0;
                receiptPrintDocument.Print();
            }

            // The cut runs once after the main job, even when every string was paged and no main
            // job printed.
            PrintHelper.CutPaper(printConfig);

            // Extra printers come from a comma-separated list. Empty entries and the configured
            // main printer are skipped, so the main printer gets no second copy.
            if (printConfig.IsMultiPrint)
            {
                string[] printerName = printConfig.MultiPrinterNames.Split(',');

                foreach (var printer in printerName)
                {
                    if (!string.IsNullOrEmpty(printer))
                    {
                        if (printer != printConfig.PrinterName)
                        {
                            // Each copy reuses printObjectList and restarts at item 0. In POS mode
                            // the handler redraws PrintTextAndImageList instead.
                            PrintDocument imagePrintDocument = PrintHelper.GetPrintDocument(printConfig, printer);
                            imagePrintDocument.PrintPage += new PrintPageEventHandler(imagePrintDocument_PrintPage);
                            printedCount = 0;
                            imagePrintDocument.Print();
                            PrintHelper.CutPaper(printConfig, printer);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the separator used for splitting: the text from the first "#paging" through its
        /// first CRLF. It grows the candidate one character at a time and stops at the first
        /// candidate that ends with CRLF. If no CRLF follows the marker, it returns the tail minus
        /// its last character, plus CRLF. If no marker appears after index 0, it returns the whole
        /// string.
        /// </summary>
        private string Substring(string str)
        {
            int startIndex = str.IndexOf("#paging");
            if (startIndex <= 0)
                return str;

            string result = "";
            for (int i = 0; i < str.Length - startIndex; i++)
            {
                result = str.Substring(startIndex, i);
                if (result.EndsWith("\r\n")) return result;
            }
            return result + "\r\n";
        }


        /// <summary>
        /// Strings are split into single lines after runs of blank lines are collapsed, so each
        /// entry is one image or one line that PrintCommon can measure.
        /// </summary>
        private void CreatePrintObjectList()
        {
            this.printObjectList = new List<object>();
            foreach (Object printItem in PrintTextAndImageList)
            {
                if (printItem is Image)
                {
                    printObjectList.Add(printItem);
                }
                else if (printItem is string)
                {
                    string content = printItem.ToString();
                    // Repeated replacing shrinks any run, so "a\r\n\r\n\r\nb" becomes "a\r\nb" and
                    // blank lines between text are dropped.
                    while (content.Contains("\r\n\r\n"))
                    {
                        content = content.Replace("\r\n\r\n", "\r\n");
                    }
                    var lines = content.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                    foreach (var line in lines)
                    {
                        printObjectList.Add(line);
                    }
                }
            }
        }
        private List<Object> printObjectList = null;
        
        /// <summary>
        /// Shared by every document built in Print. The IsPosPrint flag, not the document, chooses
        /// which drawing routine runs.
        /// </summary>
        private void imagePrintDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            if (printConfig.IsPosPrint)
            {
                PrintPos(e);
                return;
            }

            PrintCommon(e);
        }

        /// <summary>
        /// Fills one page from printObjectList, starting at printedCount. Usable height is the
        /// paper height minus the top and bottom margins, or the width minus the side margins when
        /// the printer defaults to landscape. Example: with usable height 100 and line height 20,
        /// lines go at y 10, 30, 50 and 70. The next line would need 110, so HasMorePages is set
        /// and printedCount stays on that line for the next page.
        /// </summary>
        private void PrintCommon(PrintPageEventArgs e)
        {
            float canPrintHeight = 0;
            if (e.PageSettings.PrinterSettings.DefaultPageSettings.Landscape)
                canPrintHeight = e.PageSettings.PaperSize.Width - e.PageSettings.Margins.Left - e.PageSettings.Margins.Right;
            else
                canPrintHeight = e.PageSettings.PaperSize.Height - e.PageSettings.Margins.Top - e.PageSettings.Margins.Bottom;

            float x = 0;
            float y = 10;
            Font printFont = GetPrintFont();


            while (printedCount < printObjectList.Count)
            {
                Object printItem = printObjectList[printedCount];
                if (printItem is Image)
                {
                    Image image = printItem as Image;
                    if (y + image.Height > canPrintHeight)
                    {
                        e.HasMorePages = true;
                        return;
                    }
                    e.Graphics.DrawImage(image, x, y);

                    // Each image is followed by a 5-unit gap, while text lines are not.
                    y += image.Height + 5;
                }
                else
                {
                    string line = printItem.ToString();
                    float lineHeight = printFont.GetHeight(e.Graphics);
                    if (y + lineHeight > canPrintHeight)
                    {
                        e.HasMorePages = true;
                        return;
                    }
                    DrawLine(line, e.Graphics, x, y);
                    y += lineHeight;
                }
                printedCount++;
            }
        }

        /// <summary>
        /// Draws all of PrintTextAndImageList on a single page, with no height check and no
        /// HasMorePages. It collapses blank lines the same way CreatePrintObjectList does. It then
        /// moves y down by LinesBeforeCut extra line heights to leave blank space before the cut.
        /// </summary>
        private void PrintPos(PrintPageEventArgs e)
        {
            float x = 0;
            float y = 10;
            Font printFont = GetPrintFont();

            foreach (Object printItem in PrintTextAndImageList)
            {
                if (printItem is Image)
                {
                    Image image = printItem as Image;
                    e.Graphics.DrawImage(image, x, y);

                    y += image.Height + 5;
                }
                else
                {
                    string content = printItem.ToString();
                    while (content.Contains("\r\n\r\n"))
                    {
                        content = content.Replace("\r\n\r\n", "\r\n");
                    }
                    var lines = content.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                    foreach (var line in lines)
                    {
                        DrawLine(line, e.Graphics, x, y);
                        y += printFont.GetHeight(e.Graphics);
                    }
                }
            }
            for (int i = 0; i < printConfig.LinesBeforeCut; i++)
            {
                e.Graphics.DrawString("\r\n", printFont, new SolidBrush(Color.Black), x, y);
                y += printFont.GetHeight(e.Graphics);
            }
        }

        /// <summary>
        /// POS printing uses PrintFontSize and other printers use CommonPrintFontSize, both in the
        /// same font family.
        /// </summary>
        private Font GetPrintFont()
        {
            Font font = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.PrintFontSize);
            if (!this.printConfig.IsPosPrint)
                font = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.CommonPrintFontSize);
            return font;
        }

        /// <summary>
        /// Each character is drawn at a fixed pitch. A character that takes one byte in the Chinese
        /// code page (GBK) advances one letter width, and any other advances two. With a width of 7,
        /// "A中" advances 7 and then 14.
        /// </summary>
        private void DrawLine(string line, Graphics graphics, float x, float y)
        {
            Font printFont = GetPrintFont();
            SolidBrush brush = new SolidBrush(Color.Black);
            float letterWidth = GetLetterWidth();
            // x is a local copy, so the caller's position does not change, and callers move y down
            // one line themselves.
            foreach (var letter in line)
            {
                graphics.DrawString(letter.ToString(), printFont, brush, x, y);
                if (System.Text.Encoding.GetEncoding(936).GetByteCount(letter.ToString()) == 1)
                {
                    x += letterWidth;
                }
                else
                {
                    x += letterWidth * 2;
                }
            }
        }

        /// <summary>
        /// Chosen by the same flag as GetPrintFont: LetterWidth for POS, CommonLetterWidth
        /// otherwise.
        /// </summary>
        private float GetLetterWidth()
        {
            float letterWidth = this.PrintConfig.LetterWidth;
            if (!this.printConfig.IsPosPrint)
                letterWidth = this.PrintConfig.CommonLetterWidth;
            return letterWidth;
        }
    }
}
