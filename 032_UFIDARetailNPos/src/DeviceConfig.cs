/*
 * Provides one lazily built device configuration holding cash drawer and line display settings.
 * The settings come from a DeviceConfig.xml under the DataPath system parameter, preferring the
 * custom copy and falling back to the default one. Text resources for the UI culture are applied
 * to the XML before it is read. Entries are filled by reflection and are then looked up by name.
 * In write mode the file-name lookup also creates the custom copy from the default file.
 */
namespace UFIDA.Retail.NPos
{
    using System;

    using System.Globalization;
    using System.IO;
    using System.Reflection;
    using System.Xml;
    using System.Xml.Serialization;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;
    

    public class DeviceConfig
    {
        /// <summary>
        /// Stays null until a load finds at least one device, so each later Instance access tries
        /// again.
        /// </summary>
        private static DeviceConfig _configuration;
		private CashDrawerConfig[] _cashdrawers;
		private LineDisplayConfig[] _linedisplay;

		[XmlIgnore]
		public static DeviceConfig Instance
		{
			get
			{
				if (_configuration == null)
				{
					Init();
				}
				return _configuration;
			}
			
		}

		/// <summary>
		/// Load exceptions are logged, not rethrown, so callers of Instance see null instead.
		/// </summary>
		private static void Init()
		{
			
			try
			{
				if (_configuration == null)
				{
					_configuration = Init(GetDeviceCfgFileName(false));
				}
			}
			catch (System.Exception e)
			{
				 Logger.WriteLine(e.Message);
			}
			if (_configuration == null) Logger.WriteLine(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0002);

		}

        //获取自定义目录下的DeviceConfig.xml
        //当isWrite为true时，如果自定义文件不存在，执行文件拷贝操作
        public static string GetDeviceCfgFileName(Boolean IsWrite)
        {
            //自定义文件
            string fileName = (System.IO.Path.Combine(SysPara.GetSysPara("DataPath").ToString(),"XML","Config\\Custom","DeviceConfig.xml"));

            fileName = Tools.GetTemplateFileFullName(fileName);

            //默认文件
            string defaultfileName = (System.IO.Path.Combine(SysPara.GetSysPara("DataPath").ToString(), "XML", "Config", "DeviceConfig.xml"));

            string destPath = (System.IO.Path.Combine(SysPara.GetSysPara("DataPath").ToString(), "XML","Config", "Custom"));

            // Write mode makes sure the custom file exists, so that later writes go there and not
            // to the default file.
            if (IsWrite == true)
            {
                string destFileName = fileName;
                if (!File.Exists(destFileName))
                {
                    if (!Directory.Exists(destPath))
                    {
                        Directory.CreateDirectory(destPath);
                    }
                    XmlDocument document = new XmlDocument();
                    document.XmlResolver = null;
                    // The custom file is absent in this branch, so the read-mode lookup resolves
                    // to the default file, and the copy is built from it.
                    document.Load(GetDeviceCfgFileName(false));
                    // Resources are applied before copying, so the localized text is what gets
                    // saved into the custom file.
                    Tools.ApplyXmlResource(document, Tools.GetResFile(   GetDeviceCfgFileName(false), new CultureInfo(SysPara.GetString("UICultureName"))));

                    // Only the /configuration/npos subtree is kept, wrapped in a new configuration
                    // root element.
                    XmlNode selectNode = document.DocumentElement.SelectSingleNode("/configuration/npos");

                    XmlDocument destDocument = new XmlDocument();
                    XmlDeclaration dec = destDocument.CreateXmlDeclaration("1.0", "utf-8", "");
                    destDocument.InsertBefore(dec, destDocument.DocumentElement);

                    XmlNode returnNode = destDocument.ImportNode(selectNode, true);

                    XmlElement elm = destDocument.CreateElement("", "configuration", "");

                    elm.AppendChild(returnNode);
                    destDocument.AppendChild(elm);

                    destDocument.Save(destFileName);
                    document = null;
                    destDocument = null;
                }
                fileName = destFileName;
            }
            else
            {
                // Read mode returns the default path without checking that the default file
                // exists.
                if (File.Exists(fileName))
                {
                    fileName = fileName;
                }
                else
                {
                    fileName = defaultfileName;
                }
            }
            return fileName;
        }

        private static DeviceConfig Init(string fileName)
		{
			XmlDocument document = new XmlDocument();
			document.XmlResolver = null;
			document.Load(fileName);
			Tools.ApplyXmlResource(document, Tools.GetResFile(fileName, new CultureInfo(SysPara.GetString("UICultureName"))));

			// Each public property is matched to a child element named with the property name in
			// lower case; for example, a property Name is read from a name element.
			Type type = typeof(CashDrawerConfig);
			PropertyInfo[] properties = type.GetProperties();
			// Finds cashDrawer elements at any depth in the document.
			XmlNodeList cashdrawers = document.DocumentElement.SelectNodes("/descendant::cashDrawer");
			XmlNode cashdrawer = null;
			CashDrawerConfig[] cashDrawerConfigs=null;
			LineDisplayConfig[] lineDisplayConfigs =null;
			int k,i;
			XmlNode node;
			if(cashdrawers!=null && cashdrawers.Count>0)
			{
				 cashDrawerConfigs=new CashDrawerConfig[cashdrawers.Count];
				for(k=0;k<cashdrawers.Count;k++)
				{
					cashdrawer = cashdrawers[k];
					cashDrawerConfigs[k]=new CashDrawerConfig();
					foreach (PropertyInfo info in properties)
					{
						node = cashdrawer.SelectSingleNode(info.Name.ToLower());
						// A missing element leaves the property at its default value.
						if (node != null)
						{
							if(info.PropertyType!=typeof(bool))
							{
								// The raw InnerXml string is assigned, so every non-bool property
								// must be of type string.
								info.SetValue(cashDrawerConfigs[k], node.InnerXml, null);
							}
							else
							{
								// Any text other than true or false, in any letter case, makes
								// Convert.ToBoolean throw, and Init() then logs the exception.
								info.SetValue(cashDrawerConfigs[k], Convert.ToBoolean(node.InnerXml), null);
							}
						}
					}
				}
			}
			////////////////////////lineDisplay/////////////////////////////////
			type = typeof(LineDisplayConfig);
			properties = type.GetProperties();
			XmlNodeList lineDisplays = document.DocumentElement.SelectNodes("/descendant::lineDisplay");
			if(lineDisplays!=null && lineDisplays.Count>0)
			{
				lineDisplayConfigs=new LineDisplayConfig[lineDisplays.Count];
				for(i=0;i<lineDisplays.Count;i++)
				{
					// The cashdrawer variable is reused here to hold each lineDisplay node.
					cashdrawer = lineDisplays[i];
					lineDisplayConfigs[i]=new LineDisplayConfig();
					foreach (PropertyInfo info in properties)
					{
						node = cashdrawer.SelectSingleNode(info.Name.ToLower());
						if (node != null)
						{
							if(info.PropertyType!=typeof(bool))
							{
								info.SetValue(lineDisplayConfigs[i], node.InnerXml, null);
							}
							else
							{
								info.SetValue(lineDisplayConfigs[i], Convert.ToBoolean(node.InnerXml), null);
							}
						}
					}
				}
			}
			// With neither kind of device found, null is returned, and Instance stays unset.
			if( (cashDrawerConfigs==null || cashDrawerConfigs.Length==0) 
				&& (lineDisplayConfigs==null || lineDisplayConfigs.Length==0))
			{
				return null;
			}
			DeviceConfig deviceconfig=new DeviceConfig();
			deviceconfig.CashDrawers=cashDrawerConfigs;
			deviceconfig.lineDisplay=lineDisplayConfigs;
			return deviceconfig;
		}

		/// <summary>
		/// The attribute guides the XmlSerializer in ConfigHandler; the reflection loader ignores
		/// it.
		/// </summary>
		[XmlElement("cashDrawer")]
		public CashDrawerConfig[] CashDrawers
		{
			get
			{
				return this._cashdrawers;
			}
			set
			{
				this._cashdrawers = value;
			}
		}

		/// <summary>
		/// Linear, case-sensitive search by Name. On duplicate names the first entry wins, and null
		/// comes back when nothing matches.
		/// </summary>
		public CashDrawerConfig GetCashDrawerConfig(string name)
		{
			if (this._cashdrawers == null)
			{
				return null;
			}
			foreach (CashDrawerConfig info in this._cashdrawers)
			{
				if (name == info.Name)
				{
					return info;
				}
			}
			return null;
		}

		[XmlElement("lineDisplay")]
		public LineDisplayConfig[] lineDisplay
		{
			get
			{
				return this._linedisplay;
			}
			set
			{
				this._linedisplay = value;
			}
		}

		public LineDisplayConfig GetLineDisplayConfig(string name)
		{
			if (this._linedisplay == null)
			{
				return null;
			}
			foreach(LineDisplayConfig info in this._linedisplay)
			{
				if (name == info.Name)
				{
					return info;
				}
			}
			return null;
		}

	}

	/// <summary>
	/// Empty subclasses, so the properties the loader fills all come from BaseConfig.
	/// </summary>
	public class CashDrawerConfig : BaseConfig
	{
	}

	public class LineDisplayConfig : BaseConfig
	{
	}
	
}
