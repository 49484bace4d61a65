/*
 * Sums a value over the rows of a source table. There are two forms. One has a single bound
 * argument such as "[Order.Amount]". The other has a value expression followed by a table name.
 */
using System;
using System.Collections.Generic;
using System.Data;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common.Layout;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 求和函数
    /// </summary>
    public class SumFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            //使用表达式的时候带绑定表达式符号[]
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);

            if (paramterList.Count < 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0026);
            }
            string valueText = paramterList[0];
            string tableName;
            string columnName = string.Empty;

            if (paramterList.Count == 1)
            {
                // The text between the brackets is split at its last dot. "[Order.Amount]" gives
                // table "Order" and column "Amount", and "a.b.c" gives table "a.b" and column "c".
                // Text with no dot makes Substring(0, -1) throw ArgumentOutOfRangeException.
                string attrib = paramterList[0];
                int start = attrib.IndexOf("[");
                if (start >= 0)
                {
                    attrib = attrib.Substring(start + 1);
                }
                int end = attrib.IndexOf("]");
                if (end > 0)
                {
                    attrib = attrib.Substring(0, end);
                }
                int dot = attrib.LastIndexOf(".");
                tableName = attrib.Substring(0, dot);
                columnName = attrib.Substring(dot + 1);
            }
            else
            {
                tableName = paramterList[1];
            }


            System.Data.DataTable table = this.Context.TemplateDocument.GetSourceTable(tableName,this.Context);
            if (table == null)
            {
                throw new Exception(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0012);
            }

            double result = 0;

            // With no column name, or with a string column, the expression is evaluated row by
            // row. A typed column is summed directly by DataTable.Compute.
            if (string.IsNullOrEmpty(columnName) || table.Columns[columnName].DataType.Name.Contains("String"))
            {
                for (int i = 0; i < table.Rows.Count; i++)
                {
                    // The loop sets the shared context's row index so that the expression reads
                    // row i. The index is left at the last row afterwards.
                    this.Context.CurrentRowIndex = i;
                    object number = FunctionParserHelper.ParseValue(valueText, this.Context);

                    if (number != null)
                    {
                        double value = 0;
                        // Values that are not numbers add 0, because the result of TryParse is
                        // ignored.
                        double.TryParse(Convert.ToString(number), out value);
                        result += value;
                    }

                }
            }
            else
            {
                // Compute returns DBNull for a column with no values, and that text fails to
                // parse, so the result becomes 0.
                double.TryParse(table.Compute("Sum(" + columnName + ")", string.Empty).ToString(), out result);
            }

            return result;
        }
    }
}
