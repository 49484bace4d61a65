/*
 * Joins the string forms of two or more parameter values, each resolved by ParseParameterValue,
 * into one string.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 连接函数
    /// </summary>
    public class ConcatFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramList = FunctionParserHelper.GetParameterList(ValueText);
            // Fewer than two parameters is an error rather than an identity result.
            if (paramList.Count < 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0013);
            }

            string result = string.Empty;

            foreach (string param in paramList)
            {
                object value = this.ParseParameterValue(param);
                // Null values add nothing: "a", null, "b" gives "ab".
                if (value != null)
                {
                    result += value.ToString();
                }
            }

            return result;
        }
    }
}
