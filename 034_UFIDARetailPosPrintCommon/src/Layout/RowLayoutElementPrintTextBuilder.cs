/*
 * Builds a row's print text by joining the print texts of its child elements in order, after
 * marking the final child so it can tell it ends the row.
 */
using System;

using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// Row布局元素打印文本构造器
    /// </summary>
    public class RowLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private RowLayoutElement rowLayoutElement;
        public RowLayoutElementPrintTextBuilder(RowLayoutElement rowLayoutElement)
        {
            this.rowLayoutElement = rowLayoutElement;
        }
        public override string GetPrintText()
        {
            string printText = string.Empty;

            // i counts every child, null ones included, so it matches Children.Count.
            int i = 0;
            foreach (ILayoutElement child in rowLayoutElement.Children)
            {
                i = i + 1;
                if (child == null)
                    continue;
                // If the final child is null it is skipped, and no child gets the flag.
                if (i == rowLayoutElement.Children.Count)
                    child.IsLastElement = true;
                printText += child.GetPrintText();
            }

            return printText;
        }
    }
}
