namespace UFIDA.Retail.Barcode
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;

    /// <summary>
    /// The part's messages (UFIDA.Retail.Barcode.resx).
    /// </summary>
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), DebuggerNonUserCode]
    internal class UFIDA_Retail_Barcode
    {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_Barcode()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new System.Resources.ResourceManager("UFIDA.Retail.Barcode.UFIDA.Retail.Barcode", typeof(UFIDA_Retail_Barcode).Assembly);
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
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
    }
}
