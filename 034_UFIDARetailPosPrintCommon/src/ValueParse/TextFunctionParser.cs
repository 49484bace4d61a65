/*
 * Returns its single parameter as text, just as GetParameterList gives it, without evaluating it.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 文本函数:text("HelloWorld")
    /// </summary>
    public class TextFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList == null)
            {
                // When there is no parameter list, the result is an empty string.
                return string.Empty;
            }
            if (paramterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            return paramterList[0];
        }
    }
}
