/*
 * Exposes a few AppConfig settings as properties with descriptions and categories for a property
 * grid. Each getter and setter reads or writes straight through to the wrapped AppConfig, so
 * nothing is cached here and edits land on that object at once.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms.Design;

namespace UFIDA.Retail.Common
{
    /// <summary>
	/// AppConfigWrapper 的摘要说明。
	/// </summary>
	public sealed class AppConfigWrapper
	{
        /// <summary>
        /// The argument is stored as is; with null, any later property access throws
        /// NullReferenceException.
        /// </summary>
        public AppConfigWrapper(AppConfig oConfig)
        {
            _config = oConfig;
        }

        private AppConfig _config;


        [Description("用户名称")]
        [Category("用户信息")]
        public string 用户名称
        {
            get { return _config.UserName; }
            set { _config.UserName = value; }
        }

        [Description("用户所在单位或公司的名称")]
        [Category("用户信息")]
        public string 单位名称
        {
            get { return _config.CompanyName; }
            set { _config.CompanyName = value; }
        }

        [Description("管理端服务器地址。可为域名或IP地址。如：192.168.1.1或www.mydomain.com")]
        [Category("服务器")]
        public string 服务器地址
        {
            get { return _config.WebServerAddress; }
            set { _config.WebServerAddress = value; }
        }


        [Description("服务器端口。必须为正整数，范围从1到65535。如:8080")]
        [Category("服务器")]
        public string 服务器端口
        {
            // The port is exposed as text so the grid edits it as a string, and the setter does
            // the parsing.
            get { return _config.WebServerPort.ToString(); }
		    set 
			{
                try
                {
                    // Text that Convert.ToInt32 cannot parse, such as "abc" or "99999999999",
                    // throws and is swallowed below, so the previous port stays; a null value
                    // converts to 0.
                    _config.WebServerPort = Convert.ToInt32(value);
                }
                catch 
                {
                }
		    }
        }

        [Description("选择报表或单据打印用的打印机")]
        [Category("打印机")]
        [TypeConverter(typeof(PrinterList))]
        public string 报表打印机
        {
            get { return _config.ReportPrinter; }
            set { _config.ReportPrinter = value; }
        }

        [Description("选择打印小票、收据用的微型打印机")]
        [Category("打印机")]
        [TypeConverter(typeof(PrinterList))]
        public string POS打印机
        {
            get { return _config.POSPrinter; }
            set { _config.POSPrinter = value; }
        }
	}

}
