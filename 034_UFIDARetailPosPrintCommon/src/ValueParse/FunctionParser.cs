/*
 * Base class for formula functions. A caller sets ValueText, which is the function text, and
 * Context before calling Parse. Subclasses override Parse and split ValueText into parameters.
 * They evaluate each parameter through ParseParameterValue, which passes the parameter back to
 * FunctionParserHelper.ParseValue with the same context, so nested calls are evaluated
 * recursively.
 */
namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 公式函数解析
    /// </summary>
    public class FunctionParser
    {
        string valueText;
        Interfaces.IValueParseContext context;
        /// <summary>
        /// 解析函数
        /// </summary>
        /// <returns></returns>
        public virtual object Parse()
        {
            // The default just returns the unparsed text.
            return this.ValueText;
        }
        /// <summary>
        /// 表达式文本
        /// </summary>
        public string ValueText
        {
            get { return valueText; }
            set { valueText = value; }
        }
        /// <summary>
        /// 解析上下文
        /// </summary>
        public Interfaces.IValueParseContext Context
        {
            get { return context; }
            set { context = value; }
        }
        /// <summary>
        /// 解析参数值
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        protected virtual object ParseParameterValue(string parameter)
        {
            return FunctionParserHelper.ParseValue(parameter, context);
        }
    }
}
