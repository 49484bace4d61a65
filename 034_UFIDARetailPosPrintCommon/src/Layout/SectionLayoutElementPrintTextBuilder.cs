/*
 * Builds a section's print text by joining the print text of its row children with CRLF. A hidden
 * section yields an empty string.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class SectionLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private SectionLayoutElement sectionLayoutElement;
        
        public SectionLayoutElementPrintTextBuilder(SectionLayoutElement sectionLayoutElement)
        {
            this.sectionLayoutElement = sectionLayoutElement;
        }
        public override string GetPrintText()
        {
            if (!sectionLayoutElement.Visible)
            {
                return String.Empty;
            }

            String printText = String.Empty;

            // The foreach casts each child to RowLayoutElement, so a child of any other type
            // throws InvalidCastException. Null children are skipped.
            foreach (RowLayoutElement rle in sectionLayoutElement.Children)
            {
                if (rle != null)
                {
                    // A separator is added only once some text has been collected, so the result
                    // never starts with CRLF. A row that yields empty text adds no line: rows "",
                    // "A", "B" give "A\r\nB".
                    if (printText != String.Empty)
                    {
                        printText += "\r\n";
                    }
                    printText += rle.GetPrintText();
                }
            }
            return printText;
        }
    }
}
