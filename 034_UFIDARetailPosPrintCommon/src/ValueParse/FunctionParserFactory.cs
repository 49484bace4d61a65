/*
 * Turns a value expression into a function parser. Shorthand forms are first rewritten into
 * function-call text, the function name before the first "(" then selects a parser class ignoring
 * case, and the parser receives the rewritten text and the context. Unknown function names fall
 * back to the text parser.
 */
using System;
using System.Linq;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class FunctionParserFactory
    {
        /// <summary>
        /// The parser's ValueText is the rewritten call text, not the original shorthand: "$Qty"
        /// reaches the parser as "Item(Qty)".
        /// </summary>
        public static FunctionParser GetValueParser(string valueText, IValueParseContext context)
        {
            string functionText = GetFunctionText(valueText);

            FunctionParser functionParse = GetFunctionValueParser(functionText, context);

            functionParse.ValueText = functionText;

            functionParse.Context = context;

            return functionParse;
        }

        private static  string GetFunctionText(string valueText)
        {
            //@@XXXX 时
            if (valueText.StartsWith("@@"))
            {
                return valueText.Substring(2) + "()";
            }


            //@XXX 时
            if (valueText.StartsWith("@"))
            {
                return "Parameter(" + valueText.Substring(1) + ")";
            }

            if (valueText.StartsWith("["))
            {
                // TrimStart and TrimEnd remove every leading '[' and trailing ']', so "[[a.b]]"
                // and "[a.b]" both become "Field(a.b)".
                valueText = valueText.TrimStart('[');

                valueText = valueText.TrimEnd(']');

                return "Field(" + valueText + ")";
            }

            //$XXXX时
            if (valueText.StartsWith("$"))
            {
                // Every leading '$' is removed, so "$$x" also becomes "Item(x)".
                valueText = valueText.TrimStart('$');
                return string.Format("Item({0})",valueText);
            }

            //不包含括号时，表示Text文本
            if (!valueText.Contains("("))
            {
                // Plain text with no "(" is wrapped as a Text call. Every rewrite above also adds
                // "(", so the name lookup below always finds one.
                return string.Format("Text({0})", valueText);
            }

            //否则表示FunctionText
            return valueText;

        }

        private static FunctionParser GetFunctionValueParser(string valueText, IValueParseContext context)
        {
            // The name is everything before the first "(". For "Plus(a,b)" it is "Plus", which
            // matches "plus" once lowercased.
            string functionName = valueText.Substring(0, valueText.IndexOf("("));

            // Some parsers have two accepted names, such as "add" and "plus", or "div" and
            // "divide".
            switch (functionName.ToLower())
            {
                case "add":
                case "plus":
                    return new PlusFunctionParser();

                case "sub":
                case "subtract":
                    return new SubtractFunctionParser();

                case "mul":
                case "multiply":
                    return new MultiplyFunctionParser();

                case "div":
                case "divide":
                    return new DivideFunctionParser();

                case "currentrowindex":
                    return new CurrentRowIndexFunctionParser();

                case "currentdate":
                    return new CurrentDateFunctionParser();

                case "currenttime":
                    return new CurrentTimeFunctionParser();

                case "currentdatetime":
                    return new CurrentDateTimeFunctionParser();

                case "parameter":
                    return new ParameterFunctionParser();

                case "field":
                    return new FieldFunctionParser();

                case "item":
                    return new ItemFunctionParser();

                case "sum":
                    return new SumFunctionParser();

                case "avg":
                    return new AvgFunctionParser();

                case "max":
                    return new MaxFunctionParser();

                case "min":
                    return new MinFunctionParser();

                case "text":
                    return new TextFunctionParser();

                case "count":
                    return new CountFunctionParser();
                    
                case "concat":
                    return new ConcatFunctionParser();
                    
                case "format":
                    return new FormatFunctionParser();
                    

                case "equalstring":
                    return new EqualStringFunctionParser();

                case "notequalstring":
                    return new NotEqualStringFunctionParser();

                case "equal" :
                    return new EqualFunctionParser();

                case "abs":
                    return new AbsFunctionParser();

                case "and":
                    return new AndFunctionParser();

                case "or":
                    return new OrFunctionParser();

                case "greatequalthan":
                    return new GreatEqualThanFunctionParser();

                case "greatthan":
                    return new GreatThanFunctionParser();

                case "lessequalthan":
                    return new LessEqualThanFunctionParser();

                case "lessthan":
                    return new LessThanFunctionParser();

                case "notequal":
                    return new NotEqualFunctionParser();
                case "not":
                    return new NotFunctionParser();
                case "len":
                    return new LenFunctionParser();
                case "if":
                    return new IfFunctionParser();
                case "roworder":
                    return new RowOrderFunctionParse();
                // Any unrecognised function name is handled as plain text rather than raising an
                // error.
                default:
                    return new TextFunctionParser();

            }
        }
    }
}
