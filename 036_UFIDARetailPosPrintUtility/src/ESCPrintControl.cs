/*
 * Builds one ESC/POS byte stream for a whole receipt and sends the identical bytes to every target
 * printer. GetCommands starts with the initialize command and walks the items in order. It writes
 * images through WriteImage, cut images and "#paging" lines through WriteCut, and any other item
 * as text lines, then always ends with one more cut. WriteCut feeds the configured number of line
 * feeds and then writes the configured cut bytes.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// Prints a receipt's text and images as ESC/POS commands, sent raw to the receipt printer:
    /// text in the printer's Chinese code page (GBK), images as raster bit images, a "#paging"
    /// marker or a cut image as a paper cut. Also opens the cash drawer behind the printer.
    /// </summary>
    public class ESCPrintControl
    {
        /// <summary>
        /// ESC @, written first so that modes left from an earlier job are reset.
        /// </summary>
        private static readonly byte[] InitializeCommand = new byte[] { 27, 64 };
        private static readonly byte[] OpenCashboxCommand = new byte[] { 27, 112, 0, 60, 255 };

        public void Print(List<object> printTextAndImageList, PrintConfig printConfig)
        {
            byte[] commands = GetCommands(printTextAndImageList, printConfig);
            RawPrinter.SendBytesToPrinter(printConfig.PrinterName, commands);

            // Extra copies go to each printer in the comma-separated list. Empty names and the
            // main printer's own name are skipped.
            if (printConfig.IsMultiPrint && !string.IsNullOrEmpty(printConfig.MultiPrinterNames))
            {
                foreach (string printerName in printConfig.MultiPrinterNames.Split(','))
                {
                    if (!string.IsNullOrEmpty(printerName) && printerName != printConfig.PrinterName)
                    {
                        RawPrinter.SendBytesToPrinter(printerName, commands);
                    }
                }
            }
        }

        public void OpenCashbox(string printerName)
        {
            RawPrinter.SendBytesToPrinter(printerName, OpenCashboxCommand);
        }

        private byte[] GetCommands(List<object> printTextAndImageList, PrintConfig printConfig)
        {
            MemoryStream stream = new MemoryStream();
            Write(stream, InitializeCommand);
            foreach (object printItem in printTextAndImageList)
            {
                if (printItem is Image)
                {
                    WriteImage(stream, (Image)printItem);
                }
                else if (printItem is PosPrintImage)
                {
                    PosPrintImage posPrintImage = (PosPrintImage)printItem;
                    // A cut image adds no picture, only the paper cut.
                    if (posPrintImage.NeedCutPaper)
                    {
                        WriteCut(stream, printConfig);
                    }
                    else
                    {
                        WriteImage(stream, posPrintImage.PrintImage);
                    }
                }
                else if (printItem != null)
                {
                    string text = printItem.ToString();
                    // Blank lines are collapsed by repeating the replace until none remain. For
                    // example, "a\r\n\r\n\r\nb" becomes "a\r\n\r\nb" after one pass and "a\r\nb"
                    // after the next.
                    while (text.Contains("\r\n\r\n"))
                    {
                        text = text.Replace("\r\n\r\n", "\r\n");
                    }
                    foreach (string line in text.Split(new string[] { "\r\n" }, System.StringSplitOptions.None))
                    {
                        // A line that contains "#paging" anywhere is replaced by a cut, so any
                        // other text on that line is not printed.
                        if (line.Contains("#paging"))
                        {
                            WriteCut(stream, printConfig);
                            continue;
                        }
                        // Lines are split only on CRLF, and each one is ended with a single LF
                        // byte. A bare "\n" inside a line passes through unchanged.
                        Write(stream, Encoding.GetEncoding(936).GetBytes(line + "\n"));
                    }
                }
            }
            // The closing cut is always added, even when the last item was already a cut.
            WriteCut(stream, printConfig);
            return stream.ToArray();
        }

        private static void WriteCut(MemoryStream stream, PrintConfig printConfig)
        {
            // An LF byte is written LinesBeforeCut times; zero or a negative count writes none. A
            // null CutCommand still gets the line feeds.
            for (int i = 0; i < printConfig.LinesBeforeCut; i++)
            {
                stream.WriteByte(10);
            }
            if (printConfig.CutCommand != null)
            {
                Write(stream, printConfig.CutCommand);
            }
        }

        /// <summary>
        /// GS v 0: the image in black and white, eight dots a byte, row by row.
        /// </summary>
        private static void WriteImage(MemoryStream stream, Image image)
        {
            Bitmap bitmap = new Bitmap(image);
            // Row width in bytes is rounded up. A 300-dot-wide image needs (300+7)/8 = 38 bytes,
            // and the last 4 bits are padding.
            int widthBytes = (bitmap.Width + 7) / 8;
            // The header is GS v 0 in mode 0, then the width in bytes and the height in dots, each
            // as low byte then high byte. For example, a height of 600 is written as 88, 2.
            Write(stream, new byte[] { 29, 118, 48, 0, (byte)(widthBytes % 256), (byte)(widthBytes / 256), (byte)(bitmap.Height % 256), (byte)(bitmap.Height / 256) });
            for (int y = 0; y < bitmap.Height; y++)
            {
                byte[] row = new byte[widthBytes];
                for (int x = 0; x < bitmap.Width; x++)
                {
                    Color color = bitmap.GetPixel(x, y);
                    // A dot prints black when the pixel is more than half opaque and its weighted
                    // brightness (30 R + 59 G + 11 B, scaled by 100) is below 128. Gray 127 gives
                    // 12700 and prints; gray 128 gives 12800 and stays white.
                    if (color.A > 127 && color.R * 30 + color.G * 59 + color.B * 11 < 12800)
                    {
                        // Bits fill from the most significant end. For example, x = 9 sets bit
                        // 0x40 of byte 1.
                        row[x / 8] |= (byte)(0x80 >> (x % 8));
                    }
                }
                Write(stream, row);
            }
        }

        private static void Write(MemoryStream stream, byte[] bytes)
        {
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
