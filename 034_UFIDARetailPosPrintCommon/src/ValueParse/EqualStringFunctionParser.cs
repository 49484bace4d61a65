/*
 * Evaluates a two-argument string-equality call from ValueText. Each argument that begins with "@"
 * is resolved and converted to text, and the result is a bool.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class EqualStringFunctionParser : FunctionParser
    {
        /// <summary>
        /// Compares two arguments as text, the counterpart of NotEqualString; arguments starting
        /// with "@" are resolved first.
        /// </summary>
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            // A null parameter list yields false. A wrong argument count throws instead.
            if (paramterList == null)
            {
                return false;
            }
            if (paramterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            string leftText = paramterList[0];
            string rightText = paramterList[1];
            if (leftText.StartsWith("@"))
            {
                leftText = Convert.ToString(this.ParseParameterValue(leftText));
            }
            if (rightText.StartsWith("@"))
            {
                rightText = Convert.ToString(this.ParseParameterValue(rightText));
            }
            // The comparison is ordinal and case-sensitive. Convert.ToString turns a resolved null
            // into an empty string, so an "@" argument that resolves to null equals an empty
            // literal argument.
            return leftText == rightText;
        }
    }
}
