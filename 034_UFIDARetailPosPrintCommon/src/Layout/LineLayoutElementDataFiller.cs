/*
 * A data filler bound to one line layout element, kept from construction; it declares no fill
 * logic of its own, so the base filler's behavior applies.
 */
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class LineLayoutElementDataFiller : LayoutElementDataFiller
    {
        private LineLayoutElement lineLayoutElement;
        public LineLayoutElementDataFiller(LineLayoutElement lineLayoutElement)
        {
            this.lineLayoutElement = lineLayoutElement;
        }
    }
}
