/*
 * Averages a value over a source table.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 求均值函数
    /// </summary>
    public class AvgFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            // The first parameter is the value expression and the second is the table name.
            if (paramterList.Count != 2)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0011);
            }

            string valueText = paramterList[0];
            string tableName = paramterList[1];

            System.Data.DataTable table = this.Context.TemplateDocument.GetSourceTable(tableName,this.Context);
            if (table == null)
            {
                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0012);
            }

            // An empty table returns null, so the formula below never divides by zero rows.
            if (table.Rows.Count == 0)
            {
                return null;
            }


            string strParameter = string.Join(",", paramterList.ToArray());
            // The work is rewritten as a nested formula and evaluated recursively. For example,
            // avg(amount,Order) on a table with 4 rows becomes "divide(sum(amount,Order), 4)".
            string strFormula = string.Format("divide(sum({0}), {1})",
                strParameter, table.Rows.Count);
            return FunctionParserHelper.ParseValue(strFormula, this.Context);
        }
    }
}
