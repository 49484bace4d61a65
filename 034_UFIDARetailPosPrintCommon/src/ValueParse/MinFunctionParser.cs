/*
 * Computes the minimum of an expression over every row of a named source table. The first argument
 * is the expression text, and the second is a source name resolved through the template document.
 * For each row, the shared Context's CurrentRowIndex is set and the expression is re-evaluated, so
 * the expression sees that row's data.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class MinFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<String> parameterList = FunctionParserHelper.GetParameterList(ValueText);

            if (parameterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0011);
            }

            String leftValue = parameterList[0];
            String sourceName = parameterList[1];

            // A source that cannot be found throws an exception. A table with no rows returns null
            // rather than a number.
            DataTable sourceTable = Context.TemplateDocument.GetSourceTable(sourceName, Context);

            if (sourceTable == null)
            {
                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0012);
            }

            if (sourceTable.Rows.Count == 0)
            {
                return null;
            }

            double min = double.MaxValue;

            for (int i = 0; i < sourceTable.Rows.Count; i++)
            {
                // This mutates the shared context, and after the loop CurrentRowIndex is left at
                // the last row index.
                Context.CurrentRowIndex = i;
                object value =
                    FunctionParserHelper.ParseValue(leftValue, Context);
                // Null results are skipped. Rows yielding 5, null and 3 give 3, and if every row
                // yields null, double.MaxValue is returned.
                if (value != null)
                {
                    double dValue = Convert.ToDouble(value);
                    min = Math.Min(min, dValue);
                }
            }

            return min;
        }
    }
}
