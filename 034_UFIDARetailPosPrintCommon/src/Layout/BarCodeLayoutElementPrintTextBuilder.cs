/*
 * A print-text builder bound to one barcode layout element, which it keeps from construction; it
 * adds no behavior of its own.
 */
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class BarCodeLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private BarCodeLayoutElement barcodeLayoutElement;
        public BarCodeLayoutElementPrintTextBuilder(BarCodeLayoutElement barcodeLayoutElement)
        {
            this.barcodeLayoutElement = barcodeLayoutElement;
        }
    }
}
