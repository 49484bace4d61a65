/*
 * Creates a card reader object from an XML settings file. The custom copy is used if it exists,
 * otherwise the default file; localized resources for the UI culture are applied to either one. It
 * then reads the assembly path, type name and driver path, and copies a missing assembly or driver
 * file from the Custom config folder. Finally it loads the assembly and builds the type, passing
 * the config to its constructor. Any failure returns null.
 */
namespace UFIDA.Retail.ReadCardEquipment
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Xml;
    using UFIDA.Retail.Common;

    internal class OtherEquipment
    {
        private static string destDir = AppDomain.CurrentDomain.BaseDirectory;
        /// <summary>
        /// Default settings file, read only when the custom copy below is absent.
        /// </summary>
        private static readonly string customCardReaderPath = Path.Combine(destDir, "../Data/XML/Config/CustomReadCardSet.xml");
        private static readonly string currentCustomCardReaderPath = Path.Combine(destDir, "../Data/XML/Config/Custom/CustomReadCardSet.xml");
        private static string configDir = Path.Combine(destDir, "../Data/XML/Config/Custom");
        /// <summary>
        /// These three static fields are only overwritten when their XML node exists, so a missing
        /// node keeps the value from an earlier call, or the empty string on the first call.
        /// </summary>
        static string assemblyFile = string.Empty;
        static string driverFile = string.Empty;
        static string typeName = string.Empty;

        public static IReadCardCommon GetCardReaderEquipment(ReadCardEquipmentConfig configInfo)
        {
            XmlDocument xmldoc = new XmlDocument();
            XmlElement xmlParent = null;
            try
            {
                if (File.Exists(currentCustomCardReaderPath))
                {
                    xmldoc.Load(currentCustomCardReaderPath);
                    Tools.ApplyXmlResource(xmldoc, Tools.GetResFile(currentCustomCardReaderPath, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                }
                else
                {
                    xmldoc.Load(customCardReaderPath);
                    Tools.ApplyXmlResource(xmldoc, Tools.GetResFile(customCardReaderPath, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                }

                xmlParent = xmldoc.DocumentElement;
                XmlNode assemblyFileNode = xmlParent.SelectSingleNode("DeviceConfig/cardReader/assemblyFile");
                if (assemblyFileNode != null)
                {
                    assemblyFile = Path.Combine(destDir,assemblyFileNode.InnerText);
                }

                XmlNode typeNameNode = xmlParent.SelectSingleNode("DeviceConfig/cardReader/type");
                if (typeNameNode != null)
                {
                    typeName = typeNameNode.InnerText;
                }

                XmlNode driverfileNode = xmlParent.SelectSingleNode("DeviceConfig/cardReader/driverFile");
                if (driverfileNode != null)
                {
                    driverFile = Path.Combine(destDir, driverfileNode.InnerText);
                }

                // A missing file is restored by copying the file of the same name from configDir.
                // If that source is also absent, File.Copy throws and the method returns null.
                if (!File.Exists(assemblyFile))
                {
                    File.Copy(Path.Combine(configDir, Path.GetFileName(assemblyFile)), assemblyFile, true);
                }

                if (!File.Exists(driverFile))
                {
                    File.Copy(Path.Combine(configDir, Path.GetFileName(driverFile)), driverFile, true);
                }
                object obj = GetInstance(assemblyFile, typeName, configInfo);
                // The result is null if GetInstance failed or the created object does not
                // implement IReadCardCommon.
                return obj as IReadCardCommon;
            }
            catch (System.Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Loads the assembly by its full path, finds the type by name and calls a constructor
        /// taking one argument. An unknown type name makes GetType return null, so CreateInstance
        /// throws and this returns null.
        /// </summary>
        private static object GetInstance(string assemblyFile,string typeName,object arg)
        {
            try
            {
                Assembly assembly = Assembly.LoadFile(assemblyFile);
                Type type = assembly.GetType(typeName);
                object obj = Activator.CreateInstance(type,new object[] { arg });
                return obj;
            }
            catch (System.Exception)
            {
                return null;
            }
        }
    }
}
