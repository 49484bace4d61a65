using System.Configuration;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// One culture of the "cultures" section group in the program's config file, such as
    /// &lt;culture0 index="0" desc="简体中文" code="zh-CN"/&gt;.
    /// </summary>
    public class CultureConfigurationSection : ConfigurationSection
    {
        [ConfigurationProperty("index", DefaultValue = 0)]
        public int Index
        {
            get { return (int)this["index"]; }
            set { this["index"] = value; }
        }

        [ConfigurationProperty("desc", DefaultValue = "")]
        public string Desc
        {
            get { return (string)this["desc"]; }
            set { this["desc"] = value; }
        }

        [ConfigurationProperty("code", DefaultValue = "")]
        public string Code
        {
            get { return (string)this["code"]; }
            set { this["code"] = value; }
        }
    }
}
