/*
 * Fills a text element in two steps: FillFormat first rewrites the element's Value expression in
 * place to wrap it in a Format call when a format is set, then FillText has FunctionParserFactory
 * parse that expression against the context and stores the result as Text. The order matters,
 * since FillText must see the wrapped expression. Because Value itself is changed, each later
 * FillData call on the same element wraps it again.
 */
using UFIDA.Retail.PosPrint.Common.ValueParse;

namespace UFIDA.Retail.PosPrint.Common.Layout
{
    /// <summary>
    /// 文本布局元素数据填充器
    /// </summary>
    public class TextLayoutElementDataFiller : LayoutElementDataFiller
    {
        private TextLayoutElement textLayoutElement;
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <param name="textLayoutElement"></param>
        public TextLayoutElementDataFiller(TextLayoutElement textLayoutElement)
        {
            this.textLayoutElement = textLayoutElement;
        }
        public override void FillData(UFIDA.Retail.PosPrint.Interfaces.IValueParseContext context)
        {
            this.FillFormat(context);
            this.FillText(context);
        }

        /// <summary>
        /// 填充Format
        /// </summary>
        /// <param name="context"></param>
        private void FillFormat(UFIDA.Retail.PosPrint.Interfaces.IValueParseContext context)
        {
            if (!string.IsNullOrEmpty(this.textLayoutElement.Format))
            {
               // Example: Value "Price", Format "0.00", DataType "Decimal" becomes "Format(Price,
               // 0.00, Decimal)".
               this.textLayoutElement.Value =  string.Format("Format({0}, {1}, {2})", 
                   this.textLayoutElement.Value, this.textLayoutElement.Format, this.textLayoutElement.DataType);
            }
        }

        /// <summary>
        /// 填充Text
        /// </summary>
        /// <param name="context"></param>
        private void FillText(UFIDA.Retail.PosPrint.Interfaces.IValueParseContext context)
        {
            // An empty expression leaves Text as it was.
            if (string.IsNullOrEmpty(this.textLayoutElement.Value))
                return;

            FunctionParser valueParser = FunctionParserFactory.GetValueParser(
                this.textLayoutElement.Value, context);

            object value = valueParser.Parse();
            // A null result is printed as an empty string.
            if (value == null)
            {
                this.textLayoutElement.Text = string.Empty;

                return;
            }
            this.textLayoutElement.Text = value.ToString();
        }
    }
}
