namespace UFIDA.Retail.Common
{
    /// <summary>
    /// The program's name, version and copyright lines. InnerVersion is the version the store
    /// database's Setting row "InnerVersion" must hold.
    /// </summary>
    public static class ProductInformation
    {
        public const string Version = "13.0";
        public const string InnerVersion = "13.0.0";

        private static string title;
        private static string company;
        private static string copyright;

        static ProductInformation()
        {
            RefreshText();
        }

        public static string Title
        {
            get { return title; }
        }

        public static string Company
        {
            get { return company; }
        }

        public static string Copyright
        {
            get { return copyright; }
        }

        /// <summary>Reads the texts again in the current UI culture.</summary>
        public static void RefreshText()
        {
            title = UFIDA_Retail_Common.RES_STR_INFO_0010;
            company = UFIDA_Retail_Common.RES_STR_INFO_0011;
            copyright = UFIDA_Retail_Common.RES_STR_INFO_0012;
        }
    }
}
