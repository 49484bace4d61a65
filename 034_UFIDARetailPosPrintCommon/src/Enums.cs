/*
 * Option sets for POS printing: print modes, barcode encodings, report field kinds and text
 * alignment.
 */
namespace UFIDA.Retail.PosPrint.Common
{
    public enum PrintMode
    {
        TextAndImage,
        Image,
        ESC,
        Default, 
        Text,
        MT,
        DIGI
    }

    public enum BarCodeEncode
    {
        Code128A,
        Code128B,
        Code128C,
        EAN128
    }

    public enum ReportFieldType
    {
        /// <summary>
        /// Explicit values fix each kind's number whatever the member order.
        /// </summary>
        DataField = 0,
        Formula = 1,
        Parameter = 2,
        Specail = 3
    }

    public enum TextAlign
    {
        Left=0,
        Center=1,
        Right=2
    }
}
