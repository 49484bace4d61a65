/*
 * Resolves the single argument and returns the character count of its text as an int.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 长度函数:Len(值)，值的文本的字符数，空值为 0
    /// </summary>
    public class LenFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList == null || paramterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            object value = this.ParseParameterValue(paramterList[0]);
            // Only null is tested directly. DBNull.Value's text is empty, so it also gives 0, and
            // a value whose text is "abc" gives 3.
            return value == null ? 0 : value.ToString().Length;
        }
    }
}
