/*
 * Fills a row element by passing the shared parse context straight to its child elements, adding
 * no row-level data of its own.
 */
using UFIDA.Retail.PosPrint.Interfaces;
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// Row布局元素数据填充器
    /// </summary>
    public class RowLayoutElementDataFiller : LayoutElementDataFiller
    {
        private RowLayoutElement rowLayoutElement;

        public RowLayoutElementDataFiller(RowLayoutElement rowLayoutElement)
        {
            this.rowLayoutElement = rowLayoutElement;
        }

        public override void FillData(UFIDA.Retail.PosPrint.Interfaces.IValueParseContext context)
        {
            // The base FillDataChildren walks the children; the row itself keeps no value.
            this.FillDataChildren(context, this.rowLayoutElement.Children);
        }
    }
}
