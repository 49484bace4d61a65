/*
 * Fills data for a whole report by passing the report element's children and the value-parse
 * context to the base class's FillDataChildren; it keeps no other state.
 */
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class ReportLayoutElementDataFiller : LayoutElementDataFiller
    {
        private ReportLayoutElement reportLayoutElement;

        public ReportLayoutElementDataFiller(ReportLayoutElement reportLayoutElement)
        {
            this.reportLayoutElement = reportLayoutElement;
        }

        public override void FillData(IValueParseContext context)
        {
            FillDataChildren(context, this.reportLayoutElement.Children);
        }

    }
}
