/*
 * Adds two arguments as doubles. Each argument resolved to DBNull counts as zero, and the sum is
 * returned as a double.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class PlusFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0024);
            }
            double leftValue = 0;
            if (ParseParameterValue(parameterList[0]) != System.DBNull.Value)
            {
                leftValue = Convert.ToDouble(ParseParameterValue(parameterList[0]));
            }

            double rightValue = 0;
            if (ParseParameterValue(parameterList[1]) != System.DBNull.Value)
            {
                rightValue = Convert.ToDouble(ParseParameterValue(parameterList[1]));
            }
            return leftValue + rightValue;
        }
    }
}
