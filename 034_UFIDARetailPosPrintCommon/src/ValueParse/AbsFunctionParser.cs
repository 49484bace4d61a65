/*
 * Function that returns the absolute value of its single argument.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class AbsFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            // When there is no parameter list, the result is an empty string rather than a number.
            if (paramterList == null)
            {
                return string.Empty;
            }
            if (paramterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            string numberText = paramterList[0];
            // The argument is evaluated first, so it may be a nested expression. Its result must
            // convert to double.
            double number = Convert.ToDouble(this.ParseParameterValue(numberText));
            return Math.Abs(number);
        }
    }
}
