namespace UFIDA.Retail.DataExchange
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Globalization;
    using System.Reflection;
    using System.Resources;

    /// <summary>
    ///    A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), DebuggerNonUserCode]
    internal class UFIDA_Retail_DataExchange_ServerManager
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal UFIDA_Retail_DataExchange_ServerManager()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    ResourceManager manager = new ResourceManager("UFIDA.Retail.DataExchange.UFIDA.Retail.DataExchange.ServerManager", typeof(UFIDA_Retail_DataExchange_ServerManager).Assembly);
                    resourceMan = manager;
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static string RES_STR_INFO_0001
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0002
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0003
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0004
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0005
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0006
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0007
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0009
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0010
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0011
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0012
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0013
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0014
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0015
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0016
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0017
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0018
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0019
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0020
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0021
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0022
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0023
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0024
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture);
            }
        }
    }
}
