/*
 * Multiplies exactly two parameter values, each resolved by ParseParameterValue, and returns the
 * product as a double.
 */
using System;
using System.Collections.Generic;

using UFIDA.Retail.PosPrint.Common;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 乘积函数
    /// </summary>
    public class MultiplyFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramList = FunctionParserHelper.GetParameterList(ValueText);
            if (paramList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0022);
            }

            double p1 = Convert.ToDouble(this.ParseParameterValue(paramList[0]));
            double p2 = Convert.ToDouble(this.ParseParameterValue(paramList[1]));

            return p1 * p2;
        }
    }
}
