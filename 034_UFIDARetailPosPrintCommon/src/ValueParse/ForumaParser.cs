/*
 * Rewrites an infix arithmetic expression as nested calls of plus, subtract, multiply and divide,
 * and checks whether expression text is acceptable. ParseWithParentheses splits at an operator
 * found outside parentheses by the Find*Operator scans and recurses on both sides, or removes one
 * enclosing pair of parentheses, or hands any other text to ParseWithOutParentheses, which drops
 * all parentheses and splits at the first operator. CheckExperssion is independent of the parsers
 * and only returns a verdict. No state is kept between calls.
 */
using System;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class ForumaParser
    {
        /// <summary>
        /// Returns the function-call form of text, so "a-(b+c)" becomes "subtract(a,plus(b,c))",
        /// while operands are copied as written. An empty operand on either side of an operator
        /// throws an Exception carrying the RES_STR_INFO_0017 message.
        /// </summary>
        public string ParseWithParentheses(string text)
        {
            string[] parametors = new string[2];
            string ParameterValue = string.Empty;
            string[] isHaveOperator = new string[2];

            #region 处理以小数点开头或结尾的情况

            // A bare leading or trailing decimal point is completed with a zero at each recursion
            // level: "5." becomes "5.0" and ".5" becomes "0.5".
            if (text.EndsWith(".")) { text += "0"; }
            if (text.StartsWith(".")) { text = "0" + text; }
            #endregion

            #region 检查+-*/

            #region +
          
            // Operators are tried in the order +, -, *, /, and the first kind that occurs outside
            // all parentheses wins, so + and - bind loosest; each scan reports its rightmost
            // match. "a*b+c" splits at + into plus(multiply(a,b),c).
            isHaveOperator = this.FindPlusOperator(text);
            #endregion

            #region -
            // A scan that finds nothing leaves both slots null, which passes control to the next
            // operator kind.
            if (isHaveOperator[0] == null || isHaveOperator[1] == null)
            {
                isHaveOperator = this.FindSubtractOperator(text);
            }
            #endregion

            #region *
            if (isHaveOperator[0] == null || isHaveOperator[1] == null)
            {
                isHaveOperator = this.FindMultiplyOperator(text);
            }
            #endregion

            #region /
            if (isHaveOperator[0] == null || isHaveOperator[1] == null)
            {
                isHaveOperator = this.FindDivideOperator(text);
            }
            #endregion

            #endregion
     
            #region 带参数的函数解析
            if (null != isHaveOperator)
            {
                // Both slots null means no operator lies outside parentheses, and that case is
                // handled in the else branch below.
                if (isHaveOperator[0] != null || isHaveOperator[1] != null)
                {
                    switch (isHaveOperator[1])
                    {
                        #region 计算中遇到+操作
                        case  "+":
                            #region 如果存在操作符，那么根据操作符分割text为两个字符串
                            // The left operand is everything before the operator's index and the
                            // right operand everything after it. In "a+b+c" the rightmost + at
                            // index 3 gives "a+b" and "c", so the result is plus(plus(a,b),c).
                            parametors[0] = text.Substring(0, int.Parse(isHaveOperator[0]));
                            parametors[1] = text.Substring(int.Parse(isHaveOperator[0]) + 1);
                            // An operator at either end leaves an empty side and throws, so a
                            // leading sign as in "-5" is rejected.
                            if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                            {
                                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                            }
                            #endregion
                            try
                            {
                                #region 转换为函数内容
                                // Both sides go back through ParseWithParentheses, so a
                                // parenthesized side such as "(b+c)" is unwrapped and parsed in
                                // turn.
                                ParameterValue = string.Format("plus({0},{1})", this.ParseWithParentheses(parametors[0]), this.ParseWithParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                                #endregion
                            }
                            catch (Exception ex)
                            {
                                // A failure in either recursive call is rethrown as a plain
                                // Exception carrying only the inner message.
                                throw new Exception(ex.Message);
                            }

                            return ParameterValue;
                        #endregion

                        #region 计算中遇到 -
                        case  "-":
                            #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                            // Minus uses the same split; it is reached only when no + lies outside
                            // parentheses, and it splits at the rightmost -, so "a-b-c" gives
                            // subtract(subtract(a,b),c).
                            parametors[0] = text.Substring(0, int.Parse(isHaveOperator[0]));
                            parametors[1] = text.Substring(int.Parse(isHaveOperator[0]) + 1);
                            if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                            {
                                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                            }
                            #endregion
                            try
                            {
                                #region 转换为函数内容
                                ParameterValue = string.Format("subtract({0},{1})", this.ParseWithParentheses(parametors[0]), this.ParseWithParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                                #endregion
                            }
                            catch (Exception ex)
                            {
                                throw new Exception(ex.Message);
                            }

                            return ParameterValue;
                        #endregion

                        #region 计算中遇到 *
                        case "*":
                            #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                            // This is reached only when the text has no + or - outside
                            // parentheses; "a*b*c" splits at the last * into
                            // multiply(multiply(a,b),c).
                            parametors[0] = text.Substring(0, int.Parse(isHaveOperator[0]));
                            parametors[1] = text.Substring(int.Parse(isHaveOperator[0]) + 1);
                            if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                            {
                                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                            }
                            #endregion 
                            try
                            {
                                #region 转换为函数内容
                                ParameterValue = string.Format("multiply({0},{1})", this.ParseWithParentheses(parametors[0]), this.ParseWithParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                                #endregion
                            }
                            catch (Exception ex)
                            {
                                throw new Exception( ex.Message);
                            }

                            return ParameterValue;
                        #endregion

                        #region 计算中遇到 /
                        case   "/":
                            #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                            // Division is the last choice, taken when / is the only operator kind
                            // outside parentheses: "a/b/c" gives divide(divide(a,b),c).
                            parametors[0] = text.Substring(0, int.Parse(isHaveOperator[0]));
                            parametors[1] = text.Substring(int.Parse(isHaveOperator[0]) + 1);
                            if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                            {
                                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                            }
                            #endregion
                            try
                            {
                                #region 转换为函数内容
                                ParameterValue = string.Format("divide({0},{1})", this.ParseWithParentheses(parametors[0]), this.ParseWithParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                                #endregion
                            }
                            catch (Exception ex)
                            {
                                throw new Exception(ex.Message);
                            }

                            return ParameterValue;
                        #endregion

                        default:
                            break;
                    }
                }
                #endregion

                else
                {
                    #region 函数中没有操作符，判断text是不是以（）包括
                    // Text fully enclosed by one outer pair, such as "(b+c)", loses that pair and
                    // is parsed again; "(a)*(b)" never gets here because its * lies outside the
                    // parentheses.
                    if ((text.StartsWith("(")) && (text.EndsWith(")")))
                    {
                        return this.ParseWithParentheses(text.Substring(1, text.Length - 2));
                    }
                    else
                    {
                        // Anything else, such as a plain operand, goes to ParseWithOutParentheses,
                        // which returns such an operand unchanged apart from completing a decimal
                        // point.
                        return (this.ParseWithOutParentheses(text));
                    }
                    #endregion
                }
            }

            return text;
        }

        /// <summary>
        /// This conversion ignores grouping: it deletes every parenthesis, splits at the first
        /// occurrence of +, else -, else *, else /, and recurses on both sides with itself. An
        /// empty side throws, as in ParseWithParentheses.
        /// </summary>
        public string ParseWithOutParentheses(string text)
        {
            #region 去掉括号
            if (text.EndsWith(".")) { text += "0"; }
            if (text.StartsWith(".")) { text = "0" + text; }

            text = text.Replace("(", string.Empty);
            text = text.Replace(")", string.Empty);
            #endregion

            #region 算法

            var parametors = new string[2] {string.Empty, string.Empty};
            var parameterValue = string.Empty;

            // The precedence matches ParseWithParentheses, but the split is at the leftmost match:
            // "a+b*c" gives plus(a,multiply(b,c)) and "a+b+c" gives plus(a,plus(b,c)).
            if (text.Contains("+"))
            {
                #region 如果存在操作符，那么根据操作符分割text为两个字符串
                parametors[0] = text.Substring(0, text.IndexOf("+"));
                parametors[1] = text.Substring(text.IndexOf("+") + 1);

                if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                {
                    throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                }
                #endregion

                try
                {
                    #region 转换为函数内容
                    parameterValue = string.Format("plus({0},{1})", this.ParseWithOutParentheses(parametors[0]), this.ParseWithOutParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                    #endregion
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message);
                }
            }
            else if (text.Contains("-"))
            {
                #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                parametors[0] = text.Substring(0, text.IndexOf("-"));
                parametors[1] = text.Substring(text.IndexOf("-") + 1);

                if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                {
                    throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                }
                #endregion

                try
                {
                    #region 转换为函数内容
                    parameterValue = string.Format("subtract({0},{1})", this.ParseWithOutParentheses(parametors[0]), this.ParseWithOutParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                    #endregion
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message);
                }
            }
            else if (text.Contains("*"))
            {
                #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                parametors[0] = text.Substring(0, text.IndexOf("*"));
                parametors[1] = text.Substring(text.IndexOf("*") + 1);

                if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                {
                    throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                }
                #endregion 

                try
                {
                    #region 转换为函数内容
                    parameterValue = string.Format("multiply({0},{1})", this.ParseWithOutParentheses(parametors[0]), this.ParseWithOutParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                    #endregion
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message);
                }
            }
            else if (text.Contains("/"))
            {
                #region 如果存在操作符，那么根据操作符分割text为两个字符串的
                 
                parametors[0] = text.Substring(0, text.IndexOf("/"));
                parametors[1] = text.Substring(text.IndexOf("/") + 1);

                if (parametors[0] == string.Empty || parametors[1] == string.Empty)
                {
                    throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0017);
                }
                #endregion
                try
                {
                    #region 转换为函数内容
                    parameterValue = string.Format("divide({0},{1})", this.ParseWithOutParentheses(parametors[0]), this.ParseWithOutParentheses(parametors[1]));//转换为形如==拼接(abc(),bcd())类型的字符串
                    #endregion
                }
                catch (Exception ex)
                {
                    throw new Exception(ex.Message);
                }
            }
            else
            {
                // Text with none of the four operators is an operand and comes back as it is after
                // decimal-point completion, so ".5" returns as "0.5".
                return text;
            }
            #endregion

            return parameterValue;
        } 

        /// <summary>
        /// Scans text once while tracking parenthesis depth, and returns {index as decimal text,
        /// "+"} for the last + at depth zero, or {null, null} if there is none. The three scans
        /// below differ only in the character they look for.
        /// </summary>
        public string[] FindPlusOperator(string text)
        {
            int Count = 0;
            string[] mark = new string[2];
            char[] charWord = text.ToCharArray();
            for (int i = 0; i < charWord.Length; i++)
            {   
                if (charWord[i] == '(')
                {
                    Count++;
                }
                if (charWord[i] == ')')
                {
                    Count--;
                }
                if (charWord[i] == '+')
                {
                    // Only operators at depth zero count; an extra ')' drops the depth below zero
                    // and hides every later operator.
                    if (Count == 0)
                    {
                        // Later matches overwrite earlier ones, so the rightmost + is reported:
                        // "a+(b+c)+d" yields index 7.
                        mark[0] = i.ToString();
                        mark[1] = "+";
                    }
                }
            }
            return mark;
        }

        /// <summary>
        /// Uses the same depth-aware scan as FindPlusOperator, applied to '-'.
        /// </summary>
        public string[] FindSubtractOperator(string text)
        {
            int Count = 0;
            string[] mark = new string[2];
            char[] charWord = text.ToCharArray();
            //寻找算符“-”操作数。
            for (int i = 0; i < charWord.Length; i++)
            {
                if (charWord[i] == '(')
                {
                    Count++;
                }
                if (charWord[i] == ')')
                {
                    Count--;
                }
                if (charWord[i] == '-')
                {
                    if (Count == 0)
                    {
                        mark[0] = i.ToString();
                        mark[1] = "-";
                    }
                }
            }
            return mark;
        }

        public string[] FindMultiplyOperator(string text)
        {
            int Count = 0;
            string[] mark = new string[2];
            char[] charWord = text.ToCharArray();
            //寻找算符“*”
            for (int i = 0; i < charWord.Length; i++)
            {
                if (charWord[i] == '(')
                {
                    Count++;
                }
                if (charWord[i] == ')')
                {
                    Count--;
                }
                if (charWord[i] == '*')
                {
                    if (Count == 0)
                    {
                        mark[0] = i.ToString();
                        mark[1] = "*";
                    }
                }
            }
            return mark;
        }
        public string[] FindDivideOperator(string text)
        {
            int Count = 0;
            string[] mark = new string[2];
            char[] charWord = text.ToCharArray();
            //寻找算符“/”
            for (int i = 0; i < charWord.Length; i++)
            {
                if (charWord[i] == '(')
                {
                    Count++;
                }
                if (charWord[i] == ')')
                {
                    Count--;
                }
                if (charWord[i] == '/')
                {
                    if (Count == 0)
                    {
                        mark[0] = i.ToString();
                        mark[1] = "/";
                    }
                }
            }
            return mark;
        }


        /// <summary>
        /// 表达式检查3.0
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public bool CheckExperssion(string text)
        {
            // Rejects any text containing '='; the remaining rules then run in order, and the
            // first one that fails returns false.
            if (text.Contains("="))
            {
                return false;
            }
            var count = 0;
            var charWord = text.ToCharArray();

            #region 规则1：检查括号的匹配
            // Parentheses must balance in total count, and an empty pair "()" anywhere fails at
            // once. Only the final total is checked, so ")a(" passes this step and fails later on
            // its leading ')'.
            for (int i = 0; i < charWord.Length; i++)
            {
                if (charWord[i] == '(')
                {
                    count++;
                }
                if (charWord[i] == ')')
                {
                    count--;
                }
                if ((i + 1 < charWord.Length) && charWord[i] == '(' && charWord[i + 1] == ')')
                {

                    return false;
                }
            }
            if (count != 0)
            {
                return false;
            }

            #endregion

            #region 额外的规则
            var parametors = new string[2];

            if ((text.Contains(")")) && (text.IndexOf(")") < (text.Length - 1)) && !(text.ToLower().Contains("multiply") || (text.ToLower().Contains("divide")) || (text.ToLower().Contains("plus")) || (text.ToLower().Contains("sub")) || (text.ToLower().Contains("sum"))))
            {
                parametors = new string[2];
                parametors = this.FindPlusOperator(text);//检查+
                if (parametors[0] == null || parametors[1] == null)
                {
                    parametors = this.FindSubtractOperator(text);//检查-
                }
                if ((parametors[0] == null || parametors[1] == null))
                {
                    parametors = this.FindMultiplyOperator(text);//检查*
                }
                if (parametors[0] == null || parametors[1] == null)
                {
                    parametors = this.FindDivideOperator(text);//检查/
                }
            }

            // The first character may not be any of these, which include '.' and ')'. An empty
            // string reaches charWord[0] and throws IndexOutOfRangeException.
            var checkList1 = new[] { '.', ',', '!', '?', ':', ';', '"', '\'', '{', '<', '>', '\\', '|', '}', ']', '#', '$', '%', '^', '&', '`', '~', ')' };
            foreach (var t in checkList1)
            {
                if (charWord[0] == t)
                {
                    return false;
                }
            }
            // The last character may not be any of these, which include '.', '(' and '@'.
            var checkList2 = new[] { '@', '.', ',', '!', '?', ':', ';', '"', '\'', '{', '<', '>', '\\', '|', '}', '[', '#', '$', '%', '^', '&', '`', '~', '(' };
            foreach (var t in checkList2)
            {
                if (charWord[text.Length - 1] == t)
                {
                    return false;
                }
            }
            // These characters are refused anywhere; '.', ',', '(', ')', '[', ']' and '@' are
            // still allowed inside the text.
            var checkList3 = new[] { '!', '?', ':', ';', '"', '\'', '{', '<', '>', '\\', '|', '}', '#', '$', '%', '^', '&', '`', '~' };
            foreach (var t in checkList3)
            {
                if (text.Contains(t.ToString()))
                {
                    return false;
                }
            }
            // Two dots in a row, as in "1..2", are refused.
            for (int i = 0; i < charWord.Length; i++)
            {
                if (((i + 1 < charWord.Length) && (charWord[i] == charWord[i + 1]) && (charWord[i + 1] == '.')))
                {
                    return false;
                }
            }
            // An operator that is neither first nor last may not touch a comma on either side, so
            // "plus(a,-b)" is refused; the position bounds also keep i-1 and i+1 inside the
            // string.
            for (int i = 0; i < text.Length; i++)
            {
                var op = text[i];
                if (i > 0 && i < text.Length - 1)
                {
                    switch (op)
                    {
                        case '+':
                        case '-':
                        case '*':
                        case '/':
                            if ((text[i + 1] == ',') || (text[i - 1] == ','))
                            {
                                return false;
                            }
                            break;
                        default:
                            break;
                    }
                }
            }
            #endregion

            // True only means every rule above passed: "-5" returns true here, yet
            // ParseWithParentheses throws on it.
            return true;
        }
    }

}
