/*
 * Builds print text for a QR code layout element, holding only the element it was created for and
 * adding no behaviour of its own.
 */
using UFIDA.Retail.PosPrint.Common.ValueParse;
using UFIDA.Retail.PosPrint.Utility;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class QRCodeLayoutElementPrintTextBuilder : LayoutElementPrintTextBuilder
    {
        private QRCodeLayoutElement qrcodeLayoutElement;

        public QRCodeLayoutElementPrintTextBuilder(QRCodeLayoutElement qrcodeLayoutElement)
        {
            this.qrcodeLayoutElement = qrcodeLayoutElement;
        }
    }
}
