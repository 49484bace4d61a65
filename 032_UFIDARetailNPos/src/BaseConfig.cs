/*
 * Holds one device driver's settings as XmlSerializer reads them: a name, the type and assembly to
 * load, and whether the driver is enabled. The XmlElement attributes bind each property to a
 * lowercase child element. The enabled element must hold an xs:boolean value such as true or
 * false. A missing element leaves its field at null or false.
 */
using System.Xml.Serialization;

namespace UFIDA.Retail.NPos
{
    /// <summary>
    /// 一个设备驱动的配置（DeviceConfig.xml 中 cashDrawer、lineDisplay 项的子元素）：名称、类型、
    /// 装配件，是否启用。DeviceConfig 按属性名的小写形式读取子元素。
    /// </summary>
    public class BaseConfig
    {
        private string _name;
        private string _type;
        private string _assembly;
        private bool _enabled;

        [XmlElement("name")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        [XmlElement("type")]
        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }

        [XmlElement("assembly")]
        public string Assembly
        {
            get { return _assembly; }
            set { _assembly = value; }
        }

        [XmlElement("enabled")]
        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; }
        }
    }
}
