using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using UFIDA.Retail.Common;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.DBResource
{
    /// <summary>
    /// 数据库资源：数据库中保存的文字（档案名称、状态等）按界面语言翻译。
    /// 译文在表 DatabaseResource(fchrResKey, fchrCultureName, fchrResValue)，按语言读一次后缓存；
    /// 数据库本身的语言（zh-CN）或没有译文时返回原文。
    /// </summary>
    public static class DatabaseResourceHelper
    {
        private const string DatabaseCulture = "zh-CN";
        private static readonly Dictionary<string, Dictionary<string, string>> cultures = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        public static string GetString(string key)
        {
            return GetString(key, CultureInfo.CurrentUICulture.Name);
        }

        public static string GetString(string key, string cultureName)
        {
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(cultureName) || string.Equals(cultureName, DatabaseCulture, StringComparison.OrdinalIgnoreCase))
            {
                return key;
            }
            string value;
            return GetTexts(cultureName).TryGetValue(key, out value) ? value : key;
        }

        private static Dictionary<string, string> GetTexts(string cultureName)
        {
            lock (cultures)
            {
                Dictionary<string, string> texts;
                if (!cultures.TryGetValue(cultureName, out texts))
                {
                    texts = new Dictionary<string, string>();
                    try
                    {
                        DataSet ds = SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text,
                            "SELECT fchrResKey, fchrResValue FROM DatabaseResource WHERE fchrCultureName = @fchrCultureName",
                            new SqlParameter("@fchrCultureName", cultureName));
                        foreach (DataRow row in ds.Tables[0].Rows)
                        {
                            texts[Convert.ToString(row[0])] = Convert.ToString(row[1]);
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLine("DatabaseResourceHelper: " + ex.Message);
                    }
                    cultures[cultureName] = texts;
                }
                return texts;
            }
        }
    }
}
