/*
 * Finds a field of the current template document by the single name argument and evaluates that
 * field's own value expression. This lets one field reuse another field's result.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 字段函数:Item(Name)，即 $Name，取模板中该名称字段的值表达式的结果
    /// </summary>
    public class ItemFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList == null || paramterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            // Without a TemplateDocument in the context there is nothing to search, so the result
            // is null.
            TemplateDocument document = this.Context.TemplateDocument as TemplateDocument;
            if (document == null)
            {
                return null;
            }
            foreach (ReportField field in document.Fields)
            {
                if (field.Name == paramterList[0])
                {
                    // The first field whose name matches exactly wins. An empty expression gives
                    // null, and so does finding no match.
                    return string.IsNullOrEmpty(field.Value) ? null : this.ParseParameterValue(field.Value);
                }
            }
            return null;
        }
    }
}
