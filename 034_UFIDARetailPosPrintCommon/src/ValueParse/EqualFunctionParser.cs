/*
 * Function parser that returns a boolean: true when its exactly two parameters, each evaluated and
 * converted to double, differ by less than 1e-10, so 0.1+0.2 and 0.3 count as equal; any other
 * parameter count throws ArgumentException.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class EqualFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> parameterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0016);
            }
            double para1 = Convert.ToDouble(this.ParseParameterValue(parameterList[0]));
            double para2 = Convert.ToDouble(this.ParseParameterValue(parameterList[1]));
            bool isEqual = Math.Abs(para1 - para2) < 0.0000000001;
            return isEqual;
        }
    }
}
