/*
 * Function parser that returns true when its first parameter is less than or equal to its second.
 * Both are evaluated, converted to double and compared exactly, with no tolerance, and any
 * parameter count other than two throws ArgumentException.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class LessEqualThanFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> parameterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0021);
            }
            double para1 = Convert.ToDouble(this.ParseParameterValue(parameterList[0]));
            double para2 = Convert.ToDouble(this.ParseParameterValue(parameterList[1]));
            bool result = para1 <= para2;

            return result;
        }
    }
}
