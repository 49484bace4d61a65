namespace UFIDA.Retail.PosPrint.Common {
    /// <summary>
    /// The part's localized texts (its .resx beside this file).
    /// </summary>
    internal class UFIDA_Retail_PosPrint_Common {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_PosPrint_Common() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("UFIDA.Retail.PosPrint.Common.UFIDA.Retail.PosPrint.Common", typeof(UFIDA_Retail_PosPrint_Common).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string RES_STR_INFO_0001 {
            get { return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture); }
        }

        internal static string RES_STR_INFO_0002 {
            get { return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture); }
        }

        internal static string RES_STR_INFO_0003 {
            get { return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture); }
        }

        internal static string RES_STR_INFO_0004 {
            get { return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture); }
        }

        internal static string RES_STR_INFO_0005 {
            get { return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture); }
        }

        internal static string RES_STR_INFO_0006 {
            get { return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture); }
        }

        internal static string RES_STR_INFO_0007 {
            get { return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture); }
        }

        internal static string RES_STR_INFO_0008 {
            get { return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture); }
        }

        internal static string RES_STR_INFO_0009 {
            get { return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture); }
        }

        internal static string RES_STR_INFO_0010 {
            get { return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture); }
        }

        internal static string RES_STR_INFO_0011 {
            get { return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture); }
        }

        internal static string RES_STR_INFO_0012 {
            get { return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture); }
        }

        internal static string RES_STR_INFO_0013 {
            get { return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture); }
        }

        internal static string RES_STR_INFO_0014 {
            get { return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture); }
        }

        internal static string RES_STR_INFO_0015 {
            get { return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture); }
        }

        internal static string RES_STR_INFO_0016 {
            get { return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture); }
        }

        internal static string RES_STR_INFO_0017 {
            get { return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture); }
        }

        internal static string RES_STR_INFO_0018 {
            get { return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture); }
        }

        internal static string RES_STR_INFO_0021 {
            get { return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture); }
        }

        internal static string RES_STR_INFO_0022 {
            get { return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture); }
        }

        internal static string RES_STR_INFO_0023 {
            get { return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture); }
        }

        internal static string RES_STR_INFO_0024 {
            get { return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture); }
        }

        internal static string RES_STR_INFO_0025 {
            get { return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture); }
        }

        internal static string RES_STR_INFO_0026 {
            get { return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture); }
        }
    }
}
