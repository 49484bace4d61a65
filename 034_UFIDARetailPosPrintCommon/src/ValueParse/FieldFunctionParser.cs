/*
 * Resolves a field reference of the form source.table.column to its value at the context's current
 * row. It walks from the template document to the data source, then to the table, then to its
 * filled DataTable, and returns null at the first link that is missing. A column flagged for
 * decryption is decrypted before it is returned, unless the VIPInfoOnlyDigStore system parameter
 * is set.
 */
using System;
using System.Collections.Generic;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class FieldFunctionParser : FunctionParser
    {
        /// <summary>
        /// 解析参数值
        /// </summary>
        /// <returns></returns>
        public override object Parse()
        {
            List<string> parameterList = FunctionParserHelper.GetParameterList(ValueText);
            if (parameterList.Count != 1)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }

            string s = parameterList[0];
            // Optional square brackets around the reference are stripped, so [a.b.c] and a.b.c
            // read the same.
            if (s.StartsWith("["))
            {
                s = s.Substring(1);
            }
            if (s.EndsWith("]"))
            {
                s = s.Substring(0, s.Length - 1);
            }

            // The reference needs at least three dot-separated parts; any parts beyond the third
            // are ignored.
            string[] ss = s.Split('.');
            string sourceName = ss[0];
            string tableName = ss[1];
            string columnName = ss[2];

            IReportDataSource dataSource = Context.TemplateDocument.GetDataSource(sourceName);
            if (dataSource == null)
            {
                return null;
            }

            IReportDataSourceTable dataSourceTable = dataSource.GetTable(tableName
                );
            if (dataSourceTable == null)
            {
                return null;
            }

            System.Data.DataTable data = dataSourceTable.GetSourceTable(Context);
            if (data == null)
            {
                return null;
            }
            if (!data.Columns.Contains(columnName))
            {
                return null;
            }

            // A row index past the last row, as with an empty table, gives null rather than an
            // exception.
            if (Context.CurrentRowIndex > data.Rows.Count - 1)
            {
                return null;
            }

            // The decrypt flag is read from the column definitions of the data source table, not
            // from the DataTable. A decrypted value comes back as a string, while other values
            // keep their DataTable type.
            for (int i = 0; i < dataSourceTable.Columns.Count; i++)
            {
                if (dataSourceTable.Columns[i].Name == columnName && dataSourceTable.Columns[i].Decrypt && !SysPara.GetBoolean("VIPInfoOnlyDigStore"))
                {
                    return DESCryptoServiceHelper.Decrypt(data.Rows[Context.CurrentRowIndex][columnName].ToString());
                }
            }

            return data.Rows[Context.CurrentRowIndex][columnName];
        }
    }
}
