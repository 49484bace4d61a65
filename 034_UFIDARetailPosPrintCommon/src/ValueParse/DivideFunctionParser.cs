/*
 * Divides the first argument by the second.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 除函数
    /// </summary>
    public class DivideFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0015);
            }
            // Both arguments are evaluated through the context, so either may be a nested
            // expression.
            double dvidend = Convert.ToDouble(this.ParseParameterValue(paramterList[0]));
            double divisor = Convert.ToDouble(this.ParseParameterValue(paramterList[1]));
            // A divisor within 1E-10 of zero returns an int 0 instead of a double, so the caller
            // sees a different boxed type.
            if (Math.Abs(divisor) < 1E-10)
            {
                return 0;
            }
            return dvidend / divisor;
        }
    }
}
