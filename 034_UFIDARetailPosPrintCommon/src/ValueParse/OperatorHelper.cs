/*
 * Builds formula text in function-call form. The arguments are inserted verbatim, so
 * OperatorSum("1","2") gives "plus(1,2)".
 */
namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class OperatorHelper
    {
        public static string OperatorSum(string a, string b)
        {
            return string.Format("plus({0},{1})",a,b);
        }

        public static string OperatorSubtract(string a, string b)
        {
            return string.Format("subtract({0},{1})", a, b);
        }

        public static string OperatorDivide(string a, string b)
        {
            return string.Format("divide({0},{1})", a, b);
        }

        public static string OperatorMutilply(string a, string b)
        {
            // The function name is emitted spelled as "mutilply".
            return string.Format("mutilply({0},{1})", a, b);
        }


    }
}
