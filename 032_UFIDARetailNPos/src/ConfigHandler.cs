/*
 * Turns a configuration section into a DeviceConfig by finding its DeviceConfig child element and
 * deserializing it with XmlSerializer.
 */
namespace UFIDA.Retail.NPos
{
	using System.Configuration;
	using System.Xml;
	using System.Xml.Serialization;

	internal class ConfigHandler : IConfigurationSectionHandler
	{
        public ConfigHandler()
		{
		}

		object IConfigurationSectionHandler.Create(object parent, object configContext, XmlNode section)
		{
            XmlSerializer serializer = null;
            serializer = new XmlSerializer(typeof(DeviceConfig));
            // Only the first DeviceConfig child of the section is read.
            DeviceConfig config = (DeviceConfig)serializer.Deserialize(new System.Xml.XmlNodeReader(section.SelectSingleNode("DeviceConfig")));
            return config;
          
		}

	

	}

}
