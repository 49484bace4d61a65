/*
 * Categories of barcode input failure, such as missing free fields or batch code.
 */
namespace UFIDA.Retail.BarcodeInput
{
    public enum ErrorType
    {
        BarcodeError,
        ItemNotUsed,
        NotInputFree,
        NotInputBatchCode,
        NotInputValidDay,
        Excetion
    }


}
