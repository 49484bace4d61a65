/*
 * Shared font families that GetFont in LanguageTypeExtend picks by language.
 */
using System.Drawing;

namespace UFIDA.Retail.ControlPanel
{
    public static class FontAndFontSize
    {
        public static FontFamily Song = new Font("宋体", 9).FontFamily ;
        public static FontFamily Arial = new Font("Arial",9).FontFamily ;
    }
}
