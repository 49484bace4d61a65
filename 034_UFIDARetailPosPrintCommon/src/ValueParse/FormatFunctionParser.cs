/*
 * Formats the resolved first argument with a format string. The optional third argument names a
 * data type and chooses how the value is converted first. Two or three arguments are required.
 * Null, DBNull or empty values become an empty string before any format is looked at.
 */
using System;
using System.Collections.Generic;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    /// <summary>
    /// 格式化函数:Format(值, 格式字符串, 数据类型)，数据类型为数据列的类型名称（Decimal、DateTime 等）
    /// </summary>
    public class FormatFunctionParser : FunctionParser
    {
        public override object Parse()
        {
            List<string> paramterList = FunctionParserHelper.GetParameterList(this.ValueText);
            if (paramterList == null || paramterList.Count < 2 || paramterList.Count > 3)
            {
                throw new ArgumentException(UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0009);
            }
            object value = this.ParseParameterValue(paramterList[0]);
            if (value == null || value == DBNull.Value || value.ToString() == string.Empty)
            {
                return string.Empty;
            }
            string format = paramterList[1];
            // 格式字符串也可以是模板参数，如 @MoneyFormat
            if (format.StartsWith("@"))
            {
                format = Convert.ToString(this.ParseParameterValue(format));
            }
            // Type names are lower-cased before matching, so "DateTime" and "datetime" both pick
            // the date branch. A missing or unknown type falls through to the IFormattable path
            // below.
            string dataType = paramterList.Count == 3 ? paramterList[2].ToLower() : string.Empty;
            switch (dataType)
            {
                case "number":
                case "decimal":
                case "double":
                case "single":
                case "currency":
                case "varnumeric":
                case "int16":
                case "int32":
                case "int64":
                    // Numeric types all go through decimal. For example, a value of 12.5 with
                    // format "0.00" gives "12.50".
                    return Convert.ToDecimal(value).ToString(format);
                case "date":
                case "datetime":
                case "datetime2":
                case "time":
                    return Convert.ToDateTime(value).ToString(format);
            }
            // With no known type, a value that implements IFormattable (such as a number or a
            // date) gets the format with the current culture. Any other value, such as a string,
            // ignores the format and prints its own text.
            IFormattable formattable = value as IFormattable;
            return formattable != null ? formattable.ToString(format, null) : value.ToString();
        }
    }
}
