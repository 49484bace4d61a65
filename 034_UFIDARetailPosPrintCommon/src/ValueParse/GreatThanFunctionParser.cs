/*
 * Evaluates a two-argument greater-than function. Each argument is resolved through the base
 * class's parameter parsing, converted to double and compared, and a boolean is returned.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class GreatThanFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> parameterList = FunctionParserHelper.GetParameterList(ValueText);
            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0010);
            }

            double value1 = Convert.ToDouble(ParseParameterValue(parameterList[0]));
            double value2 = Convert.ToDouble(ParseParameterValue(parameterList[1]));

            bool result = value1 > value2;
            return result;
        }
    }
}
