namespace UFIDA.Retail.VipDoWith
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Globalization;
    using System.Resources;
    using System.Runtime.CompilerServices;

    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), DebuggerNonUserCode]
    internal class UFIDA_Retail_VipDoWith
    {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_VipDoWith()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    System.Resources.ResourceManager manager = new System.Resources.ResourceManager("UFIDA.Retail.VipDoWith.UFIDA.Retail.VipDoWith", typeof(UFIDA.Retail.VipDoWith.UFIDA_Retail_VipDoWith).Assembly);
                    resourceMan = manager;
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Globalization.CultureInfo Culture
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

        internal static string RES_STR_CONTROL_frmVipConsumer_BtnSearch_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_BtnSearch_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column1_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column1_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column2_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column2_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column3_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column3_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column4_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column4_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column5_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column5_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column6_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column6_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column7_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column7_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column8_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column8_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Column9_HeaderText
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Column9_HeaderText", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_label1_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_label1_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_label2_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_label2_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_txtItem_Caption
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_txtItem_Caption", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_frmVipConsumer_txtItem_ToolTips
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_frmVipConsumer_txtItem_ToolTips", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnCancel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnCancel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnDay_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnDay_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnEmail_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnEmail_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnLevel_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnLevel_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnMonth_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnMonth_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnName_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnName_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnOK_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnOK_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnPoint_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnPoint_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_btnYear_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_btnYear_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_label2_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_label2_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_label5_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_label5_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_label6_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_label6_Text", resourceCulture);
            }
        }

        internal static string RES_STR_CONTROL_FrmVIPNotices_Text
        {
            get
            {
                return ResourceManager.GetString("RES_STR_CONTROL_FrmVIPNotices_Text", resourceCulture);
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

        internal static string RES_STR_INFO_0008
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0008", resourceCulture);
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

        internal static string RES_STR_INFO_0025
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0026
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0027
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0028
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0029
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0030
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0031
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0032
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0033
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0034
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0035
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0036
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0037
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0038
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0039
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0040
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0041
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0042
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0043
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0044
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0045
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0046
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0047
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0048
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0049
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0050
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0051
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0052
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0053
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0054
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0055
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0056
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0057
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0058
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0058", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0059
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0059", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0060
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0061
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0061", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0062
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0062", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0063
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0063", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0064
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0064", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0065
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0065", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0066
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0066", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0067
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0067", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0068
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0068", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0069
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0069", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0070
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0070", resourceCulture);
            }
        }

        internal static string RES_STR_INFO_0071
        {
            get
            {
                return ResourceManager.GetString("RES_STR_INFO_0071", resourceCulture);
            }
        }
    }
}
