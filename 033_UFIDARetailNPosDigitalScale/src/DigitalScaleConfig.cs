/*
 * Loads the scale settings from two XML files into a DigitalScaleData when an instance is
 * constructed, and writes edited settings back to the custom copy of the second file. The first
 * file (DigitalScaleSet.xml or its custom copy) supplies only the enabled flag, which is also
 * published as the system parameter DigitalScaleEnabled. The second file (DigitalScale.xml or its
 * custom copy) supplies the brand, the type and the serial settings, each stored as a Value
 * attribute on an element under Brand/Type. UpdateConfig uses UpdateXmlWithAttributes to overwrite
 * or add each element, and it saves only after every element is set.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using UFIDA.Retail.Common;
using System.IO.Ports;
using System.Globalization;

namespace UFIDA.Retail.NPos.DigitalScale
{
    /// <summary>
    /// 电子秤配置类
    /// </summary>
    public class DigitalScaleConfig
    {
        /// <summary>
        /// Filled by the constructor; any value missing from the XML stays at whatever
        /// DigitalScaleData holds by default.
        /// </summary>
        private DigitalScaleData data = new DigitalScaleData();
        public DigitalScaleData DigitalScaleData
        {
            get { return data; }
            set { data = value; }
        }

        /// <summary>
        /// Computed once at type initialization from the application base directory through
        /// GetParent and then Parent, so every config path below is relative to that ancestor
        /// folder rather than to the base directory itself.
        /// </summary>
        private static readonly string BaseDirectory
            = Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory).Parent.FullName;
        public static readonly string DigitalScaleXmlPath = Path.Combine(BaseDirectory, @"Data\XML\Config\DigitalScaleSet.xml");
        public static readonly string DigitalScaleCurrentXmlPath = Path.Combine(BaseDirectory, @"Data\XML\Config\DigitalScale.xml");
        public static readonly string DigitalScaleDefaultXmlPath = Path.Combine(BaseDirectory, @"Data\XML\Config\DigitalScaleList.xml");
        /// <summary>
        /// Both custom file paths pass through Tools.GetTemplateFileFullName, while
        /// DigitalScaleCustomPath is the plain folder that UpdateConfig creates when it is absent.
        /// </summary>
        public static readonly string DigitalScaleCustomXmlPath = Tools.GetTemplateFileFullName(Path.Combine(BaseDirectory, @"Data\XML\Config\Custom\DigitalScaleSet.xml"));
        public static readonly string DigitalScaleCustomCurrentXmlPath = Tools.GetTemplateFileFullName(Path.Combine(BaseDirectory, @"Data\XML\Config\Custom\DigitalScale.xml"));
        public static readonly string DigitalScaleCustomPath = Path.Combine(BaseDirectory, @"Data\XML\Config\Custom");

        public DigitalScaleConfig()
        {
            // Reading happens here, so every new DigitalScaleConfig rereads both files from disk;
            // the parameterless DigitalScaleFactory.GetInstanceByType creates one per call and so
            // sees the files as they are at that moment.
            IniteConfigValue();
        }

        /// <summary>
        /// 初始化电子秤配置
        /// </summary>
        private void IniteConfigValue()
        {
            // Any exception, whether from a missing file, bad XML or a value that fails to
            // convert, ends reading at that point and is swallowed: fields read before it keep
            // their new values and later fields keep their defaults.
            try
            {
                //读取用户主机是否启用的配置
                XmlDocument doc = new XmlDocument();
                XmlElement eDigitalScaleConfig = null;
                // The custom file is consulted only when the default DigitalScaleSet.xml also
                // exists; with no default file the enabled flag is not read at all, even if a
                // custom copy exists.
                if (File.Exists(DigitalScaleXmlPath))
                {
                    if (File.Exists(DigitalScaleCustomXmlPath))
                    {
                        doc.Load(DigitalScaleCustomXmlPath);
                        // Resources for the UI culture named by the UICultureName system parameter
                        // are applied to the loaded document before any value is read from it.
                        Tools.ApplyXmlResource(doc, Tools.GetResFile(DigitalScaleCustomXmlPath, new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"))));
                    }
                    else
                    {
                        doc.Load(DigitalScaleXmlPath);
                        Tools.ApplyXmlResource(doc, Tools.GetResFile(DigitalScaleXmlPath, new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"))));
                    }
                    eDigitalScaleConfig = doc.DocumentElement;
                    XmlNode eDigitalScale = eDigitalScaleConfig.SelectSingleNode("DeviceConfig/DigitalScale/enabled");
                    if (eDigitalScale != null)
                    {
                        // Convert.ToBoolean accepts only "True" or "False" in any letter case;
                        // other text throws, which also skips registering the system parameter and
                        // reading the whole second file.
                        data.Enable = Convert.ToBoolean(eDigitalScale.InnerText);

                        //添加到系统参数中
                        SysPara.AddSysPara("DigitalScaleEnabled", data.Enable);
                    }
                }

                if (File.Exists(DigitalScaleCurrentXmlPath))
                {
                    if (File.Exists(DigitalScaleCustomCurrentXmlPath))
                    {
                        // The same XmlDocument is reused, and Load discards the first file's
                        // content.
                        doc.Load(DigitalScaleCustomCurrentXmlPath);
                        Tools.ApplyXmlResource(doc, Tools.GetResFile(DigitalScaleCustomCurrentXmlPath, new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"))));
                    }
                    else
                    {
                        doc.Load(DigitalScaleCurrentXmlPath);
                        Tools.ApplyXmlResource(doc, Tools.GetResFile(DigitalScaleCurrentXmlPath, new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"))));
                    }
                    eDigitalScaleConfig = doc.DocumentElement;

                    //电子秤品牌
                    XmlNode eBrand = eDigitalScaleConfig.SelectSingleNode("Brand");
                    // Brand and Type check both the element and its Value attribute, unlike the
                    // settings below, which check only the element.
                    if (eBrand != null && eBrand.Attributes["Value"] != null)
                    {
                        data.Brand = eBrand.Attributes["Value"].Value;
                    }
                    //电子秤型号
                    XmlNode eType = eDigitalScaleConfig.SelectSingleNode("Brand/Type");
                    if (eType != null && eType.Attributes["Value"] != null)
                    {
                        data.Type = eType.Attributes["Value"].Value;
                    }
                    //电子秤接口
                    XmlNode ePort = eType.SelectSingleNode("Port");
                    if (ePort != null)
                    {
                        // An element that is present without a Value attribute throws here and
                        // stops reading in the same way; the same holds for each setting below.
                        data.Port = ePort.Attributes["Value"].Value;
                    }
                    //波特率
                    XmlNode eBaudRate = eType.SelectSingleNode("BaudRate");
                    if (eBaudRate != null)
                    {
                        // Convert.ToInt32 and Convert.ToDecimal parse with the current culture,
                        // which matches how UpdateConfig writes these values with ToString.
                        data.BaudRate = Convert.ToInt32(eBaudRate.Attributes["Value"].Value);
                    }
                    //奇偶性
                    XmlNode eParity = eType.SelectSingleNode("Parity");
                    if (eParity != null)
                    {
                        // Enum.Parse here is case-sensitive and accepts either a member name such
                        // as "None" or "Even", or a numeric string.
                        data.Parity = (Parity)Enum.Parse(typeof(Parity), eParity.Attributes["Value"].Value);
                    }
                    //数据位
                    XmlNode eDataBits = eType.SelectSingleNode("DataBits");
                    if (eDataBits != null)
                    {
                        data.DataBits = Convert.ToInt32(eDataBits.Attributes["Value"].Value);
                    }
                    //停止位
                    XmlNode eStopBits = eType.SelectSingleNode("StopBits");
                    if (eStopBits != null)
                    {
                        data.StopBits = (StopBits)Enum.Parse(typeof(StopBits), eStopBits.Attributes["Value"].Value);
                    }
                    //数据序列
                    XmlNode eDataSequence = eType.SelectSingleNode("DataSequence");
                    if (eDataSequence != null)
                    {
                        data.DataSequence = (DataSequence)Enum.Parse(typeof(DataSequence), eDataSequence.Attributes["Value"].Value);
                    }
                    //分隔标志
                    XmlNode eDataSplite = eType.SelectSingleNode("DataSplite");
                    if (eDataSplite != null)
                    {
                        data.DataSplite = eDataSplite.Attributes["Value"].Value;
                    }
                    //读入数据长度
                    XmlNode eDataReadLength = eType.SelectSingleNode("DataReadLength");
                    if (eDataReadLength != null)
                    {
                        data.DataReadLength = Convert.ToInt32(eDataReadLength.Attributes["Value"].Value);
                    }
                    //数据开始位置
                    XmlNode eDataReadStart = eType.SelectSingleNode("DataReadStart");
                    if (eDataReadStart != null)
                    {
                        data.DataReadStart = Convert.ToInt32(eDataReadStart.Attributes["Value"].Value);
                    }
                    //数据长度
                    XmlNode eDataLength = eType.SelectSingleNode("DataLength");
                    if (eDataLength != null)
                    {
                        data.DataLength = Convert.ToInt32(eDataLength.Attributes["Value"].Value);
                    }
                    //数据位数
                    XmlNode eDataAccuracy = eType.SelectSingleNode("DataAccuracy");
                    if (eDataAccuracy != null)
                    {
                        data.DataAccuracy = Convert.ToInt32(eDataAccuracy.Attributes["Value"].Value);
                    }
                    //换算系数
                    XmlNode eConvertToRate = eType.SelectSingleNode("ConvertToRate");
                    if (eConvertToRate != null)
                    {
                        data.ConvertToRate = Convert.ToDecimal(eConvertToRate.Attributes["Value"].Value);
                    }
                    //数据发送方式
                    XmlNode eDataSendMode = eType.SelectSingleNode("DataSendMode");
                    if (eDataSendMode != null)
                    {
                        data.DataSendMode = (DataSendMode)Enum.Parse(typeof(DataSendMode), eDataSendMode.Attributes["Value"].Value);
                    }
                }
            }
            catch{}
        }

        /// <summary>
        /// 更新电子秤配置
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public bool UpdateConfig(DigitalScaleData data)
        {
            // The parameter shadows the field of the same name, so the object passed in is written
            // to disk and this instance's DigitalScaleData is not changed.
            bool success = false;
            try
            {
                XmlDocument doc = new XmlDocument();
                // Failures to create the folder or to copy the file are swallowed; if the custom
                // file still does not exist afterwards, Load below throws and the method returns
                // false.
                if (!Directory.Exists(DigitalScaleCustomPath))
                {
                    try { Directory.CreateDirectory(DigitalScaleCustomPath); }
                    catch { }
                }
                if (!File.Exists(DigitalScaleCustomCurrentXmlPath))
                {
                    // The custom copy is seeded from DigitalScale.xml only once; after that, edits
                    // go only to the custom file, which the constructor then prefers.
                    try { File.Copy(DigitalScaleCurrentXmlPath, DigitalScaleCustomCurrentXmlPath); }
                    catch { }
                }

                doc.Load(DigitalScaleCustomCurrentXmlPath);
                // Resources are looked up through the default file's path, not the custom path
                // that was loaded, unlike in the constructor.
                Tools.ApplyXmlResource(doc, Tools.GetResFile(DigitalScaleCurrentXmlPath, new CultureInfo(UFIDA.Retail.Common.SysPara.GetString("UICultureName"))));
                XmlElement eDigitalScaleConfig = doc.DocumentElement;

                XmlNode eBrand = eDigitalScaleConfig.SelectSingleNode("Brand");
                // UpdateXmlWithAttributes does not hand back an element it creates, so eBrand and
                // eType stay null when they are missing; the file must already contain Brand and
                // Brand/Type, or the next use of the null parent throws and the method returns
                // false.
                UpdateXmlWithAttributes(ref doc, eDigitalScaleConfig, eBrand, "Brand", data.Brand);
                
                XmlNode eType = eDigitalScaleConfig.SelectSingleNode("Brand/Type");
                UpdateXmlWithAttributes(ref doc, eBrand, eType, "Type", data.Type);

                // Each serial setting below is updated in place or, if absent, appended as a new
                // child of Type in this order.
                XmlNode ePort = eType.SelectSingleNode("Port");
                UpdateXmlWithAttributes(ref doc, eType, ePort, "Port", data.Port);

                XmlNode eParity = eType.SelectSingleNode("Parity");
                UpdateXmlWithAttributes(ref doc, eType, eParity, "Parity", data.Parity.ToString());

                XmlNode eBaudRate = eType.SelectSingleNode("BaudRate");
                UpdateXmlWithAttributes(ref doc, eType, eBaudRate, "BaudRate", data.BaudRate.ToString());

                XmlNode eDataBits = eType.SelectSingleNode("DataBits");
                UpdateXmlWithAttributes(ref doc, eType, eDataBits, "DataBits", data.DataBits.ToString());

                XmlNode eStopBits = eType.SelectSingleNode("StopBits");
                UpdateXmlWithAttributes(ref doc, eType, eStopBits, "StopBits", data.StopBits.ToString());

                XmlNode eDataSequence = eType.SelectSingleNode("DataSequence");
                UpdateXmlWithAttributes(ref doc, eType, eDataSequence, "DataSequence", data.DataSequence.ToString());

                XmlNode eDataSplite = eType.SelectSingleNode("DataSplite");
                UpdateXmlWithAttributes(ref doc, eType, eDataSplite, "DataSplite", data.DataSplite.ToString());

                XmlNode eDataReadLength = eType.SelectSingleNode("DataReadLength");
                UpdateXmlWithAttributes(ref doc, eType, eDataReadLength, "DataReadLength", data.DataReadLength.ToString());

                XmlNode eDataReadStart = eType.SelectSingleNode("DataReadStart");
                UpdateXmlWithAttributes(ref doc, eType, eDataReadStart, "DataReadStart", data.DataReadStart.ToString());

                XmlNode eDataLength = eType.SelectSingleNode("DataLength");
                UpdateXmlWithAttributes(ref doc, eType, eDataLength, "DataLength", data.DataLength.ToString());

                XmlNode eDataAccuracy = eType.SelectSingleNode("DataAccuracy");
                UpdateXmlWithAttributes(ref doc, eType, eDataAccuracy, "DataAccuracy", data.DataAccuracy.ToString());

                XmlNode eConvertToRate = eType.SelectSingleNode("ConvertToRate");
                UpdateXmlWithAttributes(ref doc, eType, eConvertToRate, "ConvertToRate", data.ConvertToRate.ToString());

                XmlNode eDataSendMode = eType.SelectSingleNode("DataSendMode");
                UpdateXmlWithAttributes(ref doc, eType, eDataSendMode, "DataSendMode", data.DataSendMode.ToString());

                // Saving comes after all updates, so an exception at any earlier step leaves the
                // file on disk as it was, apart from a freshly copied seed.
                doc.Save(DigitalScaleCustomCurrentXmlPath);

                success = true;
            }
            catch
            {
                success = false;
            }
            return success;
        }

        /// <summary>
        /// 电子秤配置原XML格式为&lt;XXXX Value="YYYY"/&gt;
        /// </summary>
        private static void UpdateXmlWithAttributes(ref XmlDocument doc, XmlNode parentNode, XmlNode node, string nodeName,string value)
        {
            XmlAttribute att;
            // An existing element keeps its position and its other attributes; only its Value
            // attribute is set, and that attribute is created if it is missing.
            if (node != null)
            {
                if (node.Attributes["Value"] != null)
                {
                    node.Attributes["Value"].Value = value;
                }
                else
                {
                    att = doc.CreateAttribute("Value");
                    att.Value = value;
                    node.Attributes.Append(att);
                }
            }
            else
            {
                // A missing element is created as nodeName and appended as the last child of
                // parentNode, which must not be null.
                node = doc.CreateElement(nodeName);
                att = doc.CreateAttribute("Value");
                att.Value = value;
                node.Attributes.Append(att);
                parentNode.AppendChild(node);
            }
        }
    }
}
