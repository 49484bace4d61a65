namespace UFIDA.Retail.PosPrint.Utility
{
    /// <summary>
    /// Plain stand-in for the printer of the MT scale (its maker's print library can't be had):
    /// prints the receipt text in the given font size on the system's default printer, through
    /// TextPrintControlV2.
    /// </summary>
    public class MTPrintControl
    {
        private int fontSize = 9;

        public int FontSize
        {
            get { return fontSize; }
            set { fontSize = value; }
        }

        public void Print(string printText)
        {
            PrintConfig printConfig = new PrintConfig();
            printConfig.IsPosPrint = true;
            printConfig.PrintFontFamily = "宋体";
            printConfig.PrintFontSize = FontSize;
            printConfig.LetterWidth = FontSize * 2 / 3f;
            new TextPrintControlV2().Print(printText, printConfig);
        }
    }
}
