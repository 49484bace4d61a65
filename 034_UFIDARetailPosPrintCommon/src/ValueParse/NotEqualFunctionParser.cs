/*
 * Evaluates a two-argument numeric inequality. Both resolved arguments are converted to double and
 * compared with a small tolerance, and the result is a bool.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class NotEqualFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0010);
            }

            double leftValue = Convert.ToDouble(ParseParameterValue(parameterList[0]));
            double rightValue = Convert.ToDouble(ParseParameterValue(parameterList[1]));
            // Differences smaller than 1e-10 count as equal. For example, 0.1 + 0.2 against 0.3
            // differ by about 5.5e-17, so the result is false.
            bool result = (Math.Abs(leftValue - rightValue) >= 1e-10);
            return result;
        }
    }
}
