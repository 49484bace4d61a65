/*
 * Builds the report's print text by joining the print text of each section child, one per line.
 */
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ReportLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        ReportLayoutElement reportLayoutElement;

        public ReportLayoutElementPrintTextBuilder(ReportLayoutElement reportLayoutElement)
        {
            this.reportLayoutElement = reportLayoutElement;
        }
        #region 取得打印用的文本
        /// <summary>
        /// 取得打印用的文本
        /// </summary>
        /// <returns></returns>
        public override string GetPrintText()
        {
            string printText = string.Empty;
            // The cast to SectionLayoutElement throws InvalidCastException for a child of any
            // other type.
            foreach (SectionLayoutElement item in this.reportLayoutElement.Children)
            {
                if (item == null) continue;

                // The separator is added only after something has been printed. Children "A", ""
                // and "B" give "A\r\n\r\nB", but "" followed by "B" gives just "B".
                if (printText != string.Empty)
                    printText += "\r\n";

                printText += item.GetPrintText();
            }
            return printText;
        }
        #endregion
    }
}
