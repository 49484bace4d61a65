namespace UFIDA.Retail.DataAccess {
    /// <summary>
    ///   The resource class for this assembly's texts (UFIDA.Retail.DataAccess.UFIDA.Retail.DataAccess.resources); the texts are in the .resx beside it.
    /// </summary>
    internal class UFIDA_Retail_DataAccess {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_DataAccess() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("UFIDA.Retail.DataAccess.UFIDA.Retail.DataAccess", typeof(UFIDA_Retail_DataAccess).Assembly);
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

        internal static string RES_STR_INFO_0019 {
            get { return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture); }
        }

        internal static string RES_STR_INFO_0020 {
            get { return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture); }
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

        internal static string RES_STR_INFO_0027 {
            get { return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture); }
        }

        internal static string RES_STR_INFO_0028 {
            get { return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture); }
        }

        internal static string RES_STR_INFO_0029 {
            get { return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture); }
        }

        internal static string RES_STR_INFO_0030 {
            get { return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture); }
        }

        internal static string RES_STR_INFO_0031 {
            get { return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture); }
        }

        internal static string RES_STR_INFO_0032 {
            get { return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture); }
        }

        internal static string RES_STR_INFO_0034 {
            get { return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture); }
        }

        internal static string RES_STR_INFO_0035 {
            get { return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture); }
        }

        internal static string RES_STR_INFO_0036 {
            get { return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture); }
        }

        internal static string RES_STR_INFO_0037 {
            get { return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture); }
        }

        internal static string RES_STR_INFO_0039 {
            get { return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture); }
        }

        internal static string RES_STR_INFO_0040 {
            get { return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture); }
        }

        internal static string RES_STR_INFO_0041 {
            get { return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture); }
        }
    }
}
