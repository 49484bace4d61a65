/*
 * Evaluates a two-argument numeric less-than comparison. Both resolved arguments are converted to
 * double, and the result is a bool. Any argument count other than two throws ArgumentException.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class LessThanFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0010);
            }

            // Null values convert to 0. The comparison is exact, with no tolerance, so 1 < 1 is
            // false.
            double leftValue = Convert.ToDouble(ParseParameterValue(parameterList[0]));
            double rightValue = Convert.ToDouble(ParseParameterValue(parameterList[1]));
            bool result = (leftValue < rightValue);

            return result;
        }
    }
}
