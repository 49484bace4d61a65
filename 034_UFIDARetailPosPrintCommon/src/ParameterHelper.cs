/*
 * Converts parameter type names between the English type names and their Chinese labels.
 * GetChinese ignores case and surrounding spaces. GetEnglish trims the input and then needs an
 * exact label. Both return null for unknown input and throw for null input.
 */
namespace UFIDA.Retail.PosPrint.Common
{
    public class ParameterHelper
    {
        /// <summary>
        /// A round trip turns " Datetime " into "时间" and then into "DateTime".
        /// </summary>
        public static string GetChinese(string parameterType)
        {
            switch (parameterType.Trim().ToUpper())
            {
                case "STRING":
                    return "文本";
                case "DOUBLE":
                    return "小数";
                case "DATETIME":
                    return "时间";
                case "INT":
                    return "整数";
                case "DATASET":
                    return "数据集";
                default:
                    return null;
            }
        }
        public static string GetEnglish(string parameterType)
        {
            switch (parameterType.Trim())
            {
                case "文本":
                    return "string";
                case "小数":
                    return "double";
                case "时间":
                    return "DateTime";
                case "整数":
                    return "int";
                case "数据集":
                    return "DataSet";
                default:
                    return null;
            }
        }

    }
}
