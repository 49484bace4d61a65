/*
 * Negates the single resolved argument as a boolean.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 逻辑非:Not(条件)
    /// </summary>
    public class NotFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList == null || paramterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            // Convert.ToBoolean turns null into false, so Not of null is true. Nonzero numbers
            // count as true, and only the texts "True" and "False" parse; any other text throws a
            // FormatException.
            return !Convert.ToBoolean(this.ParseParameterValue(paramterList[0]));
        }
    }
}
