/*
 * Base for builders of print text; by default the text is empty.
 */
namespace UFIDA.Retail.PosPrint.Common.Layout
{
    public abstract class LayoutElementPrintTextBuilder
    {
        public Utility.PrintConfig printConfig;

        public virtual string GetPrintText()
        {
            return string.Empty;
        }
    }
}
