namespace UFIDA.Retail.Business.Data
{
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// 本程序集的字符串资源（UFIDA.Retail.Business.Data.resx）
    /// </summary>
    internal class UFIDA_Retail_Business_Data
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("UFIDA.Retail.Business.Data.UFIDA.Retail.Business.Data", typeof(UFIDA_Retail_Business_Data).Assembly);
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string RES_STR_INFO_0001
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture); }
        }

        internal static string RES_STR_INFO_0002
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture); }
        }

        internal static string RES_STR_INFO_0003
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture); }
        }

        internal static string RES_STR_INFO_0004
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture); }
        }

        internal static string RES_STR_INFO_0005
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture); }
        }

        internal static string RES_STR_INFO_0006
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture); }
        }

        internal static string RES_STR_INFO_0007
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0007", resourceCulture); }
        }

        internal static string RES_STR_INFO_0008
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture); }
        }

        internal static string RES_STR_INFO_0009
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0009", resourceCulture); }
        }

        internal static string RES_STR_INFO_0010
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture); }
        }

        internal static string RES_STR_INFO_0011
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture); }
        }

        internal static string RES_STR_INFO_0012
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture); }
        }

        internal static string RES_STR_INFO_0013
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture); }
        }

        internal static string RES_STR_INFO_0014
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture); }
        }

        internal static string RES_STR_INFO_0015
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0015", resourceCulture); }
        }

        internal static string RES_STR_INFO_0016
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0016", resourceCulture); }
        }

        internal static string RES_STR_INFO_0017
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0017", resourceCulture); }
        }

        internal static string RES_STR_INFO_0018
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0018", resourceCulture); }
        }

        internal static string RES_STR_INFO_0019
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0019", resourceCulture); }
        }

        internal static string RES_STR_INFO_0020
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0020", resourceCulture); }
        }

        internal static string RES_STR_INFO_0024
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture); }
        }

        internal static string RES_STR_INFO_0025
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture); }
        }
    }
}
