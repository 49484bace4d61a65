using System;
using System.IO;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.Devices.Tests
{
    /// <summary>The installation the tests run in (bin/ and the repository root's Data folder), and its Custom settings.</summary>
    internal static class Installation
    {
        public static readonly string Root = Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/', '\\')).FullName;

        public static readonly string ConfigPath = Path.Combine(Root, "Data", "XML", "Config");

        public static void LoadDataPath()
        {
            SysPara.AddSysPara("DataPath", Path.Combine(Root, "Data"));
        }

        /// <summary>Writes a Custom copy of a settings file, which wins over the shipped one; the returned path is deleted afterwards.</summary>
        public static string WriteCustom(string fileName, string xml)
        {
            string path = Path.Combine(ConfigPath, "Custom", fileName);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, xml);
            return path;
        }
    }
}
