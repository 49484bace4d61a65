/*
 * Evaluates a two-argument logical AND. Each argument text is resolved through
 * ParseParameterValue, converted with Convert.ToBoolean, and the two results are combined.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class AndFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0010);
            }

            // Both arguments are evaluated before combining, so the right one runs even when the
            // left is false. Null converts to false, numbers are true when non-zero, and strings
            // must read "True" or "False".
            bool leftValue = Convert.ToBoolean(ParseParameterValue(parameterList[0]));
            bool rightValue = Convert.ToBoolean(ParseParameterValue(parameterList[1]));

            bool result = leftValue && rightValue;
            return result;
        }
    }
}
