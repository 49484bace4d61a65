namespace UFIDA.Retail.BarcodeInput
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;

    /// <summary>
    /// The part's texts (UFIDA.Retail.BarcodeInput.resx).
    /// </summary>
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), DebuggerNonUserCode]
    internal class UFIDA_Retail_BarcodeInput
    {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_BarcodeInput()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new System.Resources.ResourceManager("UFIDA.Retail.BarcodeInput.UFIDA.Retail.BarcodeInput", typeof(UFIDA_Retail_BarcodeInput).Assembly);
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

        internal static string RES_STR_CONTROL_frmBarcodeInput_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmBarcodeInput_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmBarcodeInput_lblBarCode_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmBarcodeInput_lblBarCode_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_frmBarcodeInput_lblNumber_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_frmBarcodeInput_lblNumber_Text", resourceCulture); }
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
    }
}
