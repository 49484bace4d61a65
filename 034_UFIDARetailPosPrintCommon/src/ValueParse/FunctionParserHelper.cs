/*
 * Splits function-call text into its top-level arguments, and runs a function text through the
 * parser factory to get its value.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class FunctionParserHelper
    {
        /// <summary>
        /// 获取函数参数列表
        /// </summary>
        /// <param name="valueText">Earme(ds.f1,v1,v2,ds.f2,(V1,V2),4,15(:),(c)c)</param>
        /// <returns></returns>
        public static List<string> GetParameterList(string valueText)
        {
            // Takes everything between the first opening bracket and the last character, which is
            // assumed to be the closing bracket; for F(a,(b,c),d) this gives a,(b,c),d.
            int index = valueText.IndexOf("(");
            string parameterString = valueText.Substring(index + 1, valueText.Length - index - 2);

            // An empty argument list, as in F(), returns null rather than an empty list.
            if (parameterString == string.Empty)
            {
                return null;
            }

            List<string> parameterList = new List<string>();
            // Commas split only at bracket depth zero, so nested brackets stay within one
            // argument: a,(b,c),d yields a, (b,c) and d, each trimmed.
            int innerBracketCounter = 0;
            int lastStart = 0;
            for (int i = 0; i < parameterString.Length; i++)
            {
                char c = parameterString[i];
                switch (c)
                {
                    case '(':
                        innerBracketCounter++;
                        break;
                    case ')':
                        innerBracketCounter--;
                        // A closing bracket without a matching opening one throws. Unclosed
                        // opening brackets stop the remaining commas from splitting.
                        if (innerBracketCounter < 0)
                        {
                            throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0018);
                        }
                        break;
                    case ',':
                        if (innerBracketCounter == 0)
                        {
                            string p = parameterString.Substring(lastStart, i - lastStart).Trim();
                            parameterList.Add(p);
                            lastStart = i + 1;
                        }
                        break;
                }
            }
            // The text after the last top-level comma is always added, so the list holds one more
            // entry than there are top-level commas.
            string pp = parameterString.Substring(lastStart, parameterString.Length - lastStart).Trim();
            parameterList.Add(pp);

            return parameterList;
        }

        /// <summary>
        /// A direct path from text to value: the factory chooses the parser for the function text,
        /// and the result of Parse is returned unchanged.
        /// </summary>
        public static object ParseValue(string functionText, IValueParseContext context)
        {
            FunctionParser functionParser = FunctionParserFactory.GetValueParser(functionText, context);
            object result = functionParser.Parse();
            return result;
        }
    }
}
