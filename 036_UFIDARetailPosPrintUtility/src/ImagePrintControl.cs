/*
 * Prints a list of images, optionally mixed with paging and paper-cut markers, on a background
 * thread: first to the configured printer, then to each extra printer named in the configuration.
 * Each public Print overload stores the items and config in fields and starts a BackgroundWorker.
 * Its handler builds a PrintDocument per printer and leaves layout to the PrintPage handler. That
 * handler picks receipt (POS) layout or page layout from PrintConfig.IsPosPrint. POS layout
 * honours "#paging" strings and PosPrintImage cut markers, while page layout breaks pages by
 * height. A cut follows each printer's job, except that extra printers skip it once a cut marker
 * has been printed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing.Printing;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Imaging;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.PosPrint.Utility
{
    // POS 打印图片
    public class ImagePrintControl
    {
        /// <summary>
        /// POS layout draws Image and PosPrintImage items and reads strings only as paging markers;
        /// page layout draws only Image items.
        /// </summary>
        public List<object> PosPrintImages { get { return _posPrintImages; } set { _posPrintImages = value; } }
        /// <summary>
        /// Set only by the List&lt;Image&gt; overload; the page handlers read PosPrintImages
        /// instead.
        /// </summary>
        public List<Image> PrintImages { get { return _printImages; } set { _printImages = value; } }
        public PrintConfig PrintConfig { get { return _printConfig; } set { _printConfig = value; } }

        /// <summary>
        /// Position in PosPrintImages for page layout, kept across PrintPage calls so each page
        /// resumes after the last item handled; POS layout uses a local count instead.
        /// </summary>
        private int printedCount = 0;
        private List<Image> _printImages;
        private List<object> _posPrintImages;
        private PrintConfig _printConfig;

        /// <summary>
        /// Cleared by PrintPos once a cut marker has been printed, after which extra printers get
        /// no separate CutPaper call.
        /// </summary>
        private bool needExtraCutPaper = true;


        public ImagePrintControl()
        { }


        public void Print(Image printImage, PrintConfig printConfig)
        {
            List<Image> images = new List<Image>();
            images.Add(printImage);

            Print(images, printConfig);
        }


        /// <summary>
        /// The caller's list is stored as is, so paging in PrintPos removes items from that same
        /// list.
        /// </summary>
        public void Print(List<object> posPrintImages, PrintConfig printConfig)
        {
            this.PrintConfig = printConfig;
            this.PosPrintImages = posPrintImages;

            // The call returns before printing finishes, and nothing here waits on or reports the
            // worker's result.
            BackgroundWorker bgw = new BackgroundWorker();
            bgw.DoWork += new DoWorkEventHandler(bgw_DoWork);
            bgw.RunWorkerAsync();
        }


        public void Print(List<Image> printImages, PrintConfig printConfig)
        {
            this.PrintConfig = printConfig;
            this.PrintImages = printImages;
            // Copied into a List<object> so the mixed-item handlers can use it, and trimming on
            // paging leaves the caller's list untouched; a null list stays null.
            this.PosPrintImages = printImages != null ? new List<object>(printImages) : null;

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
            PrintDocument imagePrintDocument = PrintHelper.GetPrintDocument(_printConfig);

            imagePrintDocument.PrintPage += new PrintPageEventHandler(imagePrintDocument_PrintPage);
            imagePrintDocument.Print();

            // The main printer is always sent a cut after its job, whatever needExtraCutPaper
            // holds.
            PrintHelper.CutPaper(_printConfig);


            // 多打印机配置
            if (_printConfig.IsMultiPrint)
            {
                // Names are split on commas without trimming; empty entries and the main printer's
                // own name are skipped so it is not printed twice.
                string[] printers = _printConfig.MultiPrinterNames.Split(',');

                foreach (string printerName in printers)
                {
                    if (!string.IsNullOrEmpty(printerName) && printerName != _printConfig.PrinterName)
                    {
                        imagePrintDocument = PrintHelper.GetPrintDocument(_printConfig, printerName);
                        imagePrintDocument.PrintPage += new PrintPageEventHandler(imagePrintDocument_PrintPage);
                        imagePrintDocument.Print();

                        if (needExtraCutPaper)
                        {
                            PrintHelper.CutPaper(_printConfig, printerName);
                        }
                    }
                }
            }
        }


        #region Print Page Events
        private void imagePrintDocument_PrintPage(object sender, PrintPageEventArgs e)
        {
            if (this.PrintConfig.IsPosPrint)
            {
                PrintPos(e);
            }
            else
            {
                PrintCommon(e);
            }
        }


        private void PrintPos(PrintPageEventArgs e)
        {
            bool needPrintCut = false;

            float x = 0; // 设置打印的初始x坐标 
            float y = 0; // 设置打印的初始y坐标 

            Font printFont = GetPrintFont();
            float lineHeight = printFont.GetHeight(e.Graphics);
            // This local count shadows the field and counts non-null items from the list's current
            // start; it only sizes the removal on paging.
            int printedCount = 0;

            // 打印
            foreach (object printObject in PosPrintImages)
            {
                if (printObject != null)
                {
                    // A string is never drawn; it only matters when it contains "#paging".
                    if (printObject is string)
                    {
                        // 打印并分页
                        string text = printObject.ToString();

                        if (text.Contains("#paging"))
                        {
                            // Drops the items handled on this page plus the marker, so the next
                            // PrintPage call starts at the next page's first item. For [img1,
                            // "#paging", img2], printedCount is 1 at the marker and RemoveRange(0,
                            // 2) leaves [img2].
                            PosPrintImages.RemoveRange(0, printedCount + 1); // 第一页已被消费，因此去掉；但，第二页还未消费，应该保留。

                            e.HasMorePages = true;

                            return;
                        }
                    }
                    else if (printObject is Image)
                    {
                        // 打印 -- 除了Cut Image
                        Image image = FormatImage(printObject as Image);
                        e.Graphics.DrawImage(image, x, y);

                        // Items stack with no gap between them.
                        y += image.Height;
                    }
                    else if (printObject is PosPrintImage)
                    {
                        PosPrintImage ppi = printObject as PosPrintImage;

                        // 打印Cut Image
                        if (ppi.NeedCutPaper == false)
                        {
                            Image image = FormatImage(ppi.PrintImage);
                            e.Graphics.DrawImage(image, x, y);

                            y += image.Height;
                        }
                        else
                        {
                            needPrintCut = true;
                            // Items after the cut marker are not drawn on this page.
                            break;
                        }
                    }

                    printedCount++;
                }
            }

            // Reserves LinesBeforeCut line heights of blank space after the last item; drawing
            // "\r\n" leaves no visible mark.
            for (int i = 0; i < _printConfig.LinesBeforeCut; i++)
            {
                e.Graphics.DrawString("\r\n", printFont, new SolidBrush(Color.Black), x, y);
                y += lineHeight;
            }

            if (needPrintCut)
            {
                // Tells Print that a cut was already sent, so extra printers are not cut a second
                // time.
                needExtraCutPaper = false;
                PrintHelper.CutPaper(_printConfig, e.PageSettings.PrinterSettings.PrinterName);
            }

            e.HasMorePages = false;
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
            float y = 0; // 设置打印的初始y坐标 
            Font printFont = GetPrintFont();

            while (this.printedCount < PosPrintImages.Count)
            {
                object printObject = PosPrintImages[this.printedCount];

                Image image = null;
                if (printObject is Image)
                {
                    image = printObject as Image;
                }

                if (image != null)
                {
                    // Starts a new page when the image would pass the bottom, unless the image
                    // alone is taller than the page, in which case it is drawn anyway so paging
                    // cannot repeat forever. With 1000 available and y at 700, a 400-high image
                    // moves to the next page, while a 1200-high one is drawn here.
                    if (y + image.Height > width && image.Height <= width)
                    {
                        e.HasMorePages = true;
                        return;
                    }

                    // 打印
                    Image printImage = FormatImage(image);

                    e.Graphics.DrawImage(printImage, x, y);

                    y += image.Height;
                }

                // Non-image items are counted and skipped, so they never end a page.
                this.printedCount++;
            }

            e.HasMorePages = false;
        }


        private Image FormatImage(Image printImage)
        {
            // Round-trips the image through BMP in memory to get a separate Image; the stream
            // stays open, as Image.FromStream needs for the life of the image.
            MemoryStream ms = new MemoryStream();
            printImage.Save(ms, ImageFormat.Bmp);
            Image img = Image.FromStream(ms);

            return img;
        }


        /// <summary>
        /// POS layout uses PrintFontSize and page layout CommonPrintFontSize; a new Font is created
        /// on each call.
        /// </summary>
        private Font GetPrintFont()
        {
            Font printFont;
            if (this.PrintConfig.IsPosPrint)
            {
                printFont = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.PrintFontSize);
            }
            else
            {
                printFont = new Font(this.PrintConfig.PrintFontFamily, this.PrintConfig.CommonPrintFontSize);
            }

            return printFont;
        }
        #endregion
    }
}
