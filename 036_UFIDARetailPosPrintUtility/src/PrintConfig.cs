/*
 * Holds printing settings with no behaviour of its own: printer selection, font and letter
 * metrics, cut handling, and label-paper options. Every property reads or writes its backing field
 * directly, with no validation. Unset values keep the CLR defaults of null, zero and false.
 */
namespace UFIDA.Retail.PosPrint.Utility
{
    public class PrintConfig
    {
        /// <summary>
        /// The array is stored and returned by reference, so a caller changing its bytes changes
        /// this configuration.
        /// </summary>
        private byte[] cutCommand;
        public byte[] CutCommand
        {
            get { return cutCommand; }
            set { cutCommand = value; }
        }
        
        /// <summary>
        /// No range check is made, so zero or negative values are stored as given.
        /// </summary>
        private int linesBeforeCut;
        public int LinesBeforeCut
        {
            get { return linesBeforeCut; }
            set { linesBeforeCut = value; }
        }
        
        private string paperName;
        public string PaperName
        {
            get { return paperName; }
            set { paperName = value; }
        }

        private string printerName;
        public string PrinterName
        {
            get { return printerName; }
            set { printerName = value; }
        }

        /// <summary>
        /// Held as one string; this class does no splitting or parsing of it.
        /// </summary>
        private string multiPrinterNames;
        public string MultiPrinterNames
        {
            get { return multiPrinterNames; }
            set { multiPrinterNames = value; }
        }
        
        private string printFontFamily;
        public string PrintFontFamily
        {
            get { return printFontFamily; }
            set { printFontFamily = value; }
        }

        private float printFontSize;
        public float PrintFontSize
        {
            get { return printFontSize; }
            set { printFontSize = value; }
        }

        /// <summary>
        /// No relation to PrintFontSize is enforced; the two are set independently.
        /// </summary>
        private float commonPrintFontSize;
        public float CommonPrintFontSize
        {
            get { return commonPrintFontSize; }
            set { commonPrintFontSize = value; }
        }
        
        private float letterWidth;
        public float LetterWidth
        {
            get { return letterWidth; }
            set { letterWidth = value; }
        }
        /// <summary>
        /// Like CommonPrintFontSize, this is independent of LetterWidth.
        /// </summary>
        private float commonLetterWidth;
        public float CommonLetterWidth
        {
            get { return commonLetterWidth; }
            set { commonLetterWidth = value; }
        }
       
        private bool isPosPrint;
        public bool IsPosPrint
        {
            get { return isPosPrint; }
            set { isPosPrint = value; }
        }
        
        private bool isPrintLabel;
        public bool IsPrintLabel
        {
            get { return isPrintLabel; }
            set { isPrintLabel = value; }
        }
        
        private bool isMultiPrint;
        public bool IsMultiPrint
        {
            get { return isMultiPrint; }
            set { isMultiPrint = value; }
        }

        //用于当使用标签纸时，标签纸的高
        private int paperHeight;
        /// <summary>
        /// Only meaningful with label paper. Any int is accepted, including zero.
        /// </summary>
        public int PaperHeight
        {
            get { return paperHeight; }
            set { paperHeight = value; }
        }

        /// <summary>
        /// 是否使用标签纸的高(配置开关：打印标签是否自动切纸)
        /// </summary>
        private bool isUsePaperHeight;
        public bool IsUsePaperHeight
        {
            get { return isUsePaperHeight; }
            set { isUsePaperHeight = value; }
        }
    }

}
