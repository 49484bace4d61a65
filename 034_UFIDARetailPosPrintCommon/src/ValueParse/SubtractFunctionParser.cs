/*
 * Subtracts the second parameter value from the first, with both resolved by ParseParameterValue,
 * and returns the difference as a double.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 相减函数
    /// </summary>
    public class SubtractFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramList = FunctionParserHelper.GetParameterList(ValueText);
            if (paramList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0025);
            }

            // Order matters: "10" and "4" give 6; a null value counts as 0.
            double p1 = Convert.ToDouble(this.ParseParameterValue(paramList[0]));
            double p2 = Convert.ToDouble(this.ParseParameterValue(paramList[1]));

            return p1 - p2;
        }
    }
}
