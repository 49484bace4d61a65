/*
 * GetPrintText reads LetterFixel from configuration, lets TrimText wrap the text when the element
 * is flagged as last, and then pads it with spaces according to its alignment; TrimText cuts lines
 * through cutString, and the three Pad methods share GetPadSpaceCount.
 */
using System.Drawing;
using System.Drawing.Text;
using System.Text;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// Builds fixed-width printer text for a text element, measuring width in bytes of the
    /// receipt printer's Chinese code page (GBK: a Chinese character is two columns wide), with
    /// the element width divided by a per-character width (LetterFixel).
    /// </summary>
    public class TextLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        TextLayoutElement textLayoutElement;
        /// <summary>
        /// This is only a default: GetPrintText overwrites it with the configured value before
        /// TrimText or any padding reads it.
        /// </summary>
        float letterFixel = 8F;//修改字体微调为8F易于计算

        public TextLayoutElementPrintTextBuilder(TextLayoutElement textLayoutElement)
        {
            this.textLayoutElement = textLayoutElement;
        }

        /// <summary>
        /// 获取一个可打印对象
        /// </summary>
        /// <returns>可打印对象</returns>
        public override string GetPrintText()
        {
            Image img = textLayoutElement.GetImage();
            Graphics g = Graphics.FromImage(img);
            Font font = new Font(PosPrintConfig.Instance.PrintFontFamily, PosPrintConfig.Instance.PrintFontSize);
            letterFixel = PosPrintConfig.Instance.LetterFixel;

            string printText = textLayoutElement.Text;
            //根据定的宽度及前面的字符，来修剪文本的长度，一个中文占2个字节，一个英文占一个字节
            printText = TrimText(printText, textLayoutElement.Width, textLayoutElement.IsLastElement);

            // Left alignment pads on the right and Right alignment pads on the left; any Align
            // value not listed here leaves the text unpadded.
            switch (this.textLayoutElement.Align)
            {
                case TextAlign.Left:
                    printText = this.PadRight(printText);
                    break;
                case TextAlign.Center:
                    printText = this.PadCenter(printText);
                    break;
                case TextAlign.Right:
                    printText = this.PadLeft(printText);
                    break;

            }

            return printText;
        }

        /// <summary>
        /// Keeps appending characters of the trimmed input to the head while the head is under
        /// intLen bytes, and puts every later character into strOutput. With intLen 10, 25 ASCII
        /// letters give a 10-letter head and a 15-letter strOutput; input already within intLen
        /// comes back whole and trimmed, with an empty strOutput.
        /// </summary>
        private string cutString(string strInput, int intLen, out string strOutput)
        {
            strInput = strInput.Trim();
            strOutput = "";
            byte[] bysStr = (Encoding.GetEncoding(936).GetBytes(strInput));
            if (bysStr.Length > (intLen))
            {
                string strRes = "";
                for (int i = 0; i < strInput.Length; i++)
                {
                    byte[] bytesSingle = (Encoding.GetEncoding(936).GetBytes(strRes));
                    // The size is checked before a character is added, so a two-byte character
                    // that crosses the limit is still kept: intLen 5 with three Chinese characters
                    // gives a 6-byte head.
                    if ((bytesSingle.Length) < (intLen))
                    {
                        strRes += strInput.Substring(i, 1);
                    }
                    else
                    {
                        strOutput += strInput.Substring(i, 1);
                    }
                }
                return strRes;
            }
            else
            {
                return strInput;
            }
        }
        /// <summary>
        /// 根据指定的宽度文本的长度（一个英文占一个长度，一个中文占2个长度）及是否最后一个字符串
        /// 返回处理后的字符串。
        /// </summary>
        /// <param name="printText">可打印内容</param>
        /// <param name="totalWidth">指定的宽度</param>
        /// <param name="isLastElement">是否是最后一个元素</param>
        /// <returns>返回处理后的可打印内容</returns>
        private string TrimText(string printText, int totalWidth, bool isLastElement)
        {
            if (string.IsNullOrEmpty(printText))
            {
                return string.Empty;
            }

            // Text of an element not flagged as last is returned unwrapped, however long it is.
            if (!isLastElement)
            {
                return printText;
            }
            
            // This requires the text element to sit exactly three levels below a
            // ReportLayoutElement. With LetterFixel 8, a report width of 381 leaves 352, or 44
            // columns, and an element 200 wide gets 25 columns.
            int printReportWidth = ((this.textLayoutElement.Parent.Parent.Parent as ReportLayoutElement).Width - 29);
            int maxreportwidth = System.Convert.ToInt32(printReportWidth / letterFixel);
            int maxeffectivewidth = System.Convert.ToInt32(totalWidth / letterFixel);
            if (maxeffectivewidth > maxreportwidth)
                maxeffectivewidth = maxreportwidth;

            string[] strlist;
            if (string.Compare(printText, "\r\n", true) > 0)
            {
                // StringSplitOptions.None keeps empty pieces, so consecutive line breaks survive
                // as blank lines.
                strlist = printText.Split(new string[] { "\r\n" }, System.StringSplitOptions.None);
            }
            else
            {
                strlist = new string[] { printText };
            }

            printText = "";
            for (int k = 0; k < strlist.Length; k++)
            {

                int PrintTextLenChang = Encoding.GetEncoding(936).GetBytes(strlist[k]).Length;
                string preCuttext = "";
                string postCuttext = strlist[k];
                // Only the first line of a piece uses the element's width, and every continuation
                // line uses the full report width. With 25 and 44 columns, a 60-letter piece
                // becomes 25 letters, a line break, and then the remaining 35 letters.
                while (PrintTextLenChang > maxeffectivewidth)
                {
                    preCuttext = cutString(postCuttext, maxeffectivewidth, out postCuttext);
                    PrintTextLenChang = Encoding.GetEncoding(936).GetBytes(postCuttext).Length;
                    maxeffectivewidth = maxreportwidth;
                    printText += preCuttext + "\r\n";
                }
                if (Encoding.GetEncoding(936).GetBytes(postCuttext).Length > 0)
                {
                    printText += postCuttext;
                }
                // When the text was split, every piece, the last one included, ends with a line
                // break, and the next piece starts again at the full report width.
                if (strlist.Length > 1)
                {
                    maxeffectivewidth = maxreportwidth;
                    printText += "\r\n";
                } 
            }


            return printText;
        }

        /// <summary>
        /// 文件左右填充
        /// </summary>
        /// <param name="printText">可打印文本</param>
        /// <returns>返回左右填充的数据</returns>
        private string PadCenter(string printText)
        {
            int padSpaceCount = GetPadSpaceCount(printText);
            // The left side gets the smaller half of the spaces: 7 spaces give 3 before the text
            // and 4 after it.
            string newText = printText.PadLeft(padSpaceCount / 2 + printText.Length, ' ');
            newText = newText.PadRight(padSpaceCount - (padSpaceCount / 2) + newText.Length, ' ');

            return newText;
        }

        /// <summary>
        /// 文本左填充
        /// </summary>
        /// <param name="printText">可打印文本</param>
        /// <returns>返回右对齐的数据</returns>
        private string PadLeft(string printText)
        {
            int padSpaceCount = GetPadSpaceCount(printText);
            // String padding counts characters, so adding the text's own length yields exactly
            // padSpaceCount spaces, whatever the text's byte size.
            return printText.PadLeft(padSpaceCount + printText.Length, ' ');
        }

        /// <summary>
        /// 文本右填充
        /// </summary>
        /// <param name="printText">可打印文本</param>
        /// <returns>返回左对齐的文本</returns>
        private string PadRight(string printText)
        {
            int padSpaceCount = GetPadSpaceCount(printText);
            return printText.PadRight(padSpaceCount + printText.Length, ' ');
        }

        /// <summary>
        /// 根据定义的宽度计算允许填充的字符数
        /// </summary>
        /// <param name="printText">打印文本</param>
        /// <returns>返回可填充的字符数</returns>
        private int GetPadSpaceCount(string printText)
        {
            Image img = textLayoutElement.GetImage();
            Graphics g = Graphics.FromImage(img);
           // Columns are the element width divided by LetterFixel, rounded. Width 96 at 8 gives 12
           // columns, so "AB中" (4 bytes) gets 8 spaces; zero columns, or text wider in bytes than
           // the column count, means no padding.
           int maxeffectivewidth = System.Convert.ToInt32(textLayoutElement.Width / letterFixel);
            if (maxeffectivewidth <= 0)
            {
                return 0;
            }

            int printTextLen = Encoding.GetEncoding(936).GetBytes(printText).Length;
            if (printTextLen > maxeffectivewidth)
            {
                return 0;
            }

            return maxeffectivewidth - printTextLen;
        }
    }
}
