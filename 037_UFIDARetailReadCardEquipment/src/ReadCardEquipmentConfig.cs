/*
 * Reads the card reader model once, at construction, from CustomReadCardSet.xml, preferring the
 * copy under Custom when it exists. A missing file, a missing node or a load error leaves
 * ProductType empty, and errors are only logged.
 */
namespace UFIDA.Retail.ReadCardEquipment
{
    using System;
    using System.IO;
    using System.Xml;
    using UFIDA.Retail.Common;

    /// <summary>
    /// 读卡器配置：读卡器型号，取自 Data\XML\Config\CustomReadCardSet.xml 的
    /// DeviceConfig/cardReader/productType（Custom 目录下的副本优先）。没有配置型号时不使用读卡器。
    /// </summary>
    public class ReadCardEquipmentConfig
    {
        private static string destDir = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// These paths resolve against the parent of the application base directory. They are built
        /// once, when the class is first used.
        /// </summary>
        private static readonly string readCardSetPath = Path.Combine(destDir, "../Data/XML/Config/CustomReadCardSet.xml");
        private static readonly string customReadCardSetPath = Path.Combine(destDir, "../Data/XML/Config/Custom/CustomReadCardSet.xml");

        private string productType = string.Empty;

        public ReadCardEquipmentConfig()
        {
            try
            {
                // The custom copy wins only when it exists. Otherwise the default path is used,
                // and that file may also be missing.
                string fileName = File.Exists(customReadCardSetPath) ? customReadCardSetPath : readCardSetPath;
                if (File.Exists(fileName))
                {
                    XmlDocument xmldoc = new XmlDocument();
                    xmldoc.Load(fileName);
                    // The path is relative to the root element, so it matches
                    // root/DeviceConfig/cardReader/productType. For example, <productType> X
                    // </productType> gives "X" after Trim.
                    XmlNode node = xmldoc.DocumentElement.SelectSingleNode("DeviceConfig/cardReader/productType");
                    if (node != null)
                    {
                        productType = node.InnerText.Trim();
                    }
                }
            }
            catch (Exception e)
            {
                UFIDA.Retail.Utility.Logger.WriteLine("读卡器配置读取失败：" + e.Message);
            }
        }

        /// <summary>读卡器型号</summary>
        public string ProductType
        {
            get { return productType; }
            // Callers can set the model directly, bypassing the file.
            set { productType = value; }
        }
    }
}
