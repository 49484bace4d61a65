/*
 * Returns the context's zero-based row index plus one, so the first row gives 1.
 */
namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class CurrentRowIndexFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            return this.Context.CurrentRowIndex + 1;
        }
    }
}
