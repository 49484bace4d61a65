/*
 * Fills a QR code element's Text by evaluating its Value expression. The factory picks a parser
 * for the expression, the parser runs against the shared context, and the result is stored as a
 * string.
 */
using System;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common.ValueParse;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public class QRCodeLayoutElementDataFiller : LayoutElementDataFiller
    {
        private QRCodeLayoutElement qrcodeLayoutElement;
        public QRCodeLayoutElementDataFiller(QRCodeLayoutElement qrcodeLayoutElement)
        {
            this.qrcodeLayoutElement = qrcodeLayoutElement;
        }

        public override void FillData(IValueParseContext context)
        {
            FillText(context);
        }

        private void FillText(IValueParseContext context)
        {
            // An empty Value leaves Text untouched.
            if (string.IsNullOrEmpty(qrcodeLayoutElement.Value))
            {
                return;
            }

            FunctionParser functionParser = FunctionParserFactory.GetValueParser(qrcodeLayoutElement.Value, context);
            object value = functionParser.Parse();
            // A null parse result clears Text to an empty string instead of leaving the old text.
            if (value == null)
            {
                qrcodeLayoutElement.Text = String.Empty;
                return;
            }

            qrcodeLayoutElement.Text = value.ToString();
        }
    }
}
