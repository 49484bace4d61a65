/*
 * Evaluates a one-argument count function. The argument names a data source, the template document
 * resolves it to a table using the current context, and the table's row count is returned.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class CountFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> parameterList = FunctionParserHelper.GetParameterList(ValueText);
            if (parameterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0014);
            }

            string sourceName = parameterList[0];
            System.Data.DataTable sourceTable = Context.TemplateDocument.GetSourceTable(sourceName, Context);
            // An unresolved source yields null, not zero.
            if (sourceTable == null)
            {
                return null;
            }
            return sourceTable.Rows.Count;
        }
    }
}
