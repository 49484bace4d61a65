namespace UFIDA.Retail.InputData
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;

    /// <summary>
    /// The part's messages and control texts (UFIDA.Retail.InputData.resx).
    /// </summary>
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), DebuggerNonUserCode]
    internal class UFIDA_Retail_InputData
    {
        private static System.Resources.ResourceManager resourceMan;
        private static System.Globalization.CultureInfo resourceCulture;

        internal UFIDA_Retail_InputData()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new System.Resources.ResourceManager("UFIDA.Retail.InputData.UFIDA.Retail.InputData", typeof(UFIDA_Retail_InputData).Assembly);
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

        internal static string RES_STR_CONTROL_FrmBrandUpdata_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_btnFinish_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_btnFinish_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_btnNext_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_btnNext_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_btnPri_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_btnPri_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_btnQuit_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_btnQuit_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_tex_flotMoney_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_txt_BrandName_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmBrandUpdata_txt_Brandcode_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_CtlItemName_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_CtrlItemType_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_btnCancel_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_btnOK_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_exCheckBox1_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultSell_exDatePickerRang1_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_CtlItemName_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_CtrlItemType_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_btnCancel_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_btnOK_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_btnOK_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireConsultStuff_exDatePickerRang1_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_btnCancel_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_btnCancel_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_btnOk_Text
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_btnOk_Text", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerItem_ToolTips", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_Caption
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_Caption", resourceCulture); }
        }

        internal static string RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_ToolTips
        {
            get { return ResourceManager.GetString("RES_STR_CONTROL_FrmRequireVouchDatePicker_exDatePickerVouch_ToolTips", resourceCulture); }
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

        internal static string RES_STR_INFO_0013
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0013", resourceCulture); }
        }

        internal static string RES_STR_INFO_0014
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0014", resourceCulture); }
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

        internal static string RES_STR_INFO_0021
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0021", resourceCulture); }
        }

        internal static string RES_STR_INFO_0022
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0022", resourceCulture); }
        }

        internal static string RES_STR_INFO_0023
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0023", resourceCulture); }
        }

        internal static string RES_STR_INFO_0024
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0024", resourceCulture); }
        }

        internal static string RES_STR_INFO_0025
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0025", resourceCulture); }
        }

        internal static string RES_STR_INFO_0026
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0026", resourceCulture); }
        }

        internal static string RES_STR_INFO_0027
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0027", resourceCulture); }
        }

        internal static string RES_STR_INFO_0028
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0028", resourceCulture); }
        }

        internal static string RES_STR_INFO_0029
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0029", resourceCulture); }
        }

        internal static string RES_STR_INFO_0030
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0030", resourceCulture); }
        }

        internal static string RES_STR_INFO_0031
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0031", resourceCulture); }
        }

        internal static string RES_STR_INFO_0032
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0032", resourceCulture); }
        }

        internal static string RES_STR_INFO_0033
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0033", resourceCulture); }
        }

        internal static string RES_STR_INFO_0034
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0034", resourceCulture); }
        }

        internal static string RES_STR_INFO_0035
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0035", resourceCulture); }
        }

        internal static string RES_STR_INFO_0036
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0036", resourceCulture); }
        }

        internal static string RES_STR_INFO_0037
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0037", resourceCulture); }
        }

        internal static string RES_STR_INFO_0038
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0038", resourceCulture); }
        }

        internal static string RES_STR_INFO_0039
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0039", resourceCulture); }
        }

        internal static string RES_STR_INFO_0040
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0040", resourceCulture); }
        }

        internal static string RES_STR_INFO_0041
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0041", resourceCulture); }
        }

        internal static string RES_STR_INFO_0042
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0042", resourceCulture); }
        }

        internal static string RES_STR_INFO_0043
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0043", resourceCulture); }
        }

        internal static string RES_STR_INFO_0044
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0044", resourceCulture); }
        }

        internal static string RES_STR_INFO_0045
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0045", resourceCulture); }
        }

        internal static string RES_STR_INFO_0046
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0046", resourceCulture); }
        }

        internal static string RES_STR_INFO_0047
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0047", resourceCulture); }
        }

        internal static string RES_STR_INFO_0048
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0048", resourceCulture); }
        }

        internal static string RES_STR_INFO_0049
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0049", resourceCulture); }
        }

        internal static string RES_STR_INFO_0050
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0050", resourceCulture); }
        }

        internal static string RES_STR_INFO_0051
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0051", resourceCulture); }
        }

        internal static string RES_STR_INFO_0052
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0052", resourceCulture); }
        }

        internal static string RES_STR_INFO_0053
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0053", resourceCulture); }
        }

        internal static string RES_STR_INFO_0054
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0054", resourceCulture); }
        }

        internal static string RES_STR_INFO_0055
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0055", resourceCulture); }
        }

        internal static string RES_STR_INFO_0056
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0056", resourceCulture); }
        }

        internal static string RES_STR_INFO_0057
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0057", resourceCulture); }
        }

        internal static string RES_STR_INFO_0058
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0058", resourceCulture); }
        }

        internal static string RES_STR_INFO_0059
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0059", resourceCulture); }
        }

        internal static string RES_STR_INFO_0060
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0060", resourceCulture); }
        }

        internal static string RES_STR_INFO_0061
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0061", resourceCulture); }
        }

        internal static string RES_STR_INFO_0062
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0062", resourceCulture); }
        }

        internal static string RES_STR_INFO_0063
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0063", resourceCulture); }
        }

        internal static string RES_STR_INFO_0064
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0064", resourceCulture); }
        }

        internal static string RES_STR_INFO_0065
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0065", resourceCulture); }
        }

        internal static string RES_STR_INFO_0066
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0066", resourceCulture); }
        }

        internal static string RES_STR_INFO_0067
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0067", resourceCulture); }
        }

        internal static string RES_STR_INFO_0068
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0068", resourceCulture); }
        }

        internal static string RES_STR_INFO_0069
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0069", resourceCulture); }
        }

        internal static string RES_STR_INFO_0070
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0070", resourceCulture); }
        }

        internal static string RES_STR_INFO_0071
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0071", resourceCulture); }
        }

        internal static string RES_STR_INFO_0072
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0072", resourceCulture); }
        }

        internal static string RES_STR_INFO_0073
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0073", resourceCulture); }
        }

        internal static string RES_STR_INFO_0075
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0075", resourceCulture); }
        }

        internal static string RES_STR_INFO_0076
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0076", resourceCulture); }
        }

        internal static string RES_STR_INFO_0077
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0077", resourceCulture); }
        }

        internal static string RES_STR_INFO_0078
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0078", resourceCulture); }
        }

        internal static string RES_STR_INFO_0079
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0079", resourceCulture); }
        }

        internal static string RES_STR_INFO_0080
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0080", resourceCulture); }
        }

        internal static string RES_STR_INFO_0085
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0085", resourceCulture); }
        }

        internal static string RES_STR_INFO_0086
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0086", resourceCulture); }
        }

        internal static string RES_STR_INFO_0087
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0087", resourceCulture); }
        }

        internal static string RES_STR_INFO_0088
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0088", resourceCulture); }
        }

        internal static string RES_STR_INFO_0089
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0089", resourceCulture); }
        }

        internal static string RES_STR_INFO_0090
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0090", resourceCulture); }
        }

        internal static string RES_STR_INFO_0091
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0091", resourceCulture); }
        }

        internal static string RES_STR_INFO_0093
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0093", resourceCulture); }
        }

        internal static string RES_STR_INFO_0094
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0094", resourceCulture); }
        }

        internal static string RES_STR_INFO_0095
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0095", resourceCulture); }
        }

        internal static string RES_STR_INFO_0096
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0096", resourceCulture); }
        }

        internal static string RES_STR_INFO_0097
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0097", resourceCulture); }
        }

        internal static string RES_STR_INFO_0098
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0098", resourceCulture); }
        }

        internal static string RES_STR_INFO_0099
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0099", resourceCulture); }
        }

        internal static string RES_STR_INFO_0100
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0100", resourceCulture); }
        }

        internal static string RES_STR_INFO_0101
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0101", resourceCulture); }
        }

        internal static string RES_STR_INFO_0103
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0103", resourceCulture); }
        }

        internal static string RES_STR_INFO_0104
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0104", resourceCulture); }
        }

        internal static string RES_STR_INFO_0105
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0105", resourceCulture); }
        }

        internal static string RES_STR_INFO_0106
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0106", resourceCulture); }
        }

        internal static string RES_STR_INFO_0107
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0107", resourceCulture); }
        }

        internal static string RES_STR_INFO_0108
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0108", resourceCulture); }
        }

        internal static string RES_STR_INFO_0109
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0109", resourceCulture); }
        }

        internal static string RES_STR_INFO_0110
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0110", resourceCulture); }
        }

        internal static string RES_STR_INFO_0111
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0111", resourceCulture); }
        }

        internal static string RES_STR_INFO_0112
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0112", resourceCulture); }
        }

        internal static string RES_STR_INFO_0113
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0113", resourceCulture); }
        }

        internal static string RES_STR_INFO_0114
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0114", resourceCulture); }
        }

        internal static string RES_STR_INFO_0115
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0115", resourceCulture); }
        }

        internal static string RES_STR_INFO_0116
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0116", resourceCulture); }
        }

        internal static string RES_STR_INFO_0117
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0117", resourceCulture); }
        }

        internal static string RES_STR_INFO_0118
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0118", resourceCulture); }
        }

        internal static string RES_STR_INFO_0119
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0119", resourceCulture); }
        }

        internal static string RES_STR_INFO_0120
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0120", resourceCulture); }
        }

        internal static string RES_STR_INFO_0121
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0121", resourceCulture); }
        }

        internal static string RES_STR_INFO_0126
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0126", resourceCulture); }
        }

        internal static string RES_STR_INFO_0127
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0127", resourceCulture); }
        }

        internal static string RES_STR_INFO_0128
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0128", resourceCulture); }
        }

        internal static string RES_STR_INFO_0129
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0129", resourceCulture); }
        }

        internal static string RES_STR_INFO_0130
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0130", resourceCulture); }
        }

        internal static string RES_STR_INFO_0131
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0131", resourceCulture); }
        }

        internal static string RES_STR_INFO_0132
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0132", resourceCulture); }
        }

        internal static string RES_STR_INFO_0133
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0133", resourceCulture); }
        }

        internal static string RES_STR_INFO_0134
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0134", resourceCulture); }
        }

        internal static string RES_STR_INFO_0135
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0135", resourceCulture); }
        }

        internal static string RES_STR_INFO_0136
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0136", resourceCulture); }
        }

        internal static string RES_STR_INFO_0137
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0137", resourceCulture); }
        }

        internal static string RES_STR_INFO_0138
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0138", resourceCulture); }
        }

        internal static string RES_STR_INFO_0139
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0139", resourceCulture); }
        }

        internal static string RES_STR_INFO_0140
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0140", resourceCulture); }
        }

        internal static string RES_STR_INFO_0144
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0144", resourceCulture); }
        }

        internal static string RES_STR_INFO_0150
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0150", resourceCulture); }
        }

        internal static string RES_STR_INFO_0154
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0154", resourceCulture); }
        }

        internal static string RES_STR_INFO_0155
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0155", resourceCulture); }
        }

        internal static string RES_STR_INFO_0156
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0156", resourceCulture); }
        }

        internal static string RES_STR_INFO_0157
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0157", resourceCulture); }
        }

        internal static string RES_STR_INFO_0158
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0158", resourceCulture); }
        }

        internal static string RES_STR_INFO_0159
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0159", resourceCulture); }
        }

        internal static string RES_STR_INFO_0160
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0160", resourceCulture); }
        }

        internal static string RES_STR_INFO_0161
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0161", resourceCulture); }
        }

        internal static string RES_STR_INFO_0162
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0162", resourceCulture); }
        }

        internal static string RES_STR_INFO_0163
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0163", resourceCulture); }
        }

        internal static string RES_STR_INFO_0165
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0165", resourceCulture); }
        }

        internal static string RES_STR_INFO_0166
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0166", resourceCulture); }
        }

        internal static string RES_STR_INFO_0167
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0167", resourceCulture); }
        }

        internal static string RES_STR_INFO_0168
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0168", resourceCulture); }
        }

        internal static string RES_STR_INFO_0169
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0169", resourceCulture); }
        }

        internal static string RES_STR_INFO_0170
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0170", resourceCulture); }
        }

        internal static string RES_STR_INFO_0171
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0171", resourceCulture); }
        }

        internal static string RES_STR_INFO_0174
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0174", resourceCulture); }
        }

        internal static string RES_STR_INFO_0176
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0176", resourceCulture); }
        }

        internal static string RES_STR_INFO_0177
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0177", resourceCulture); }
        }

        internal static string RES_STR_INFO_0178
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0178", resourceCulture); }
        }

        internal static string RES_STR_INFO_0179
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0179", resourceCulture); }
        }

        internal static string RES_STR_INFO_0180
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0180", resourceCulture); }
        }

        internal static string RES_STR_INFO_0182
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0182", resourceCulture); }
        }

        internal static string RES_STR_INFO_0183
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0183", resourceCulture); }
        }

        internal static string RES_STR_INFO_0184
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0184", resourceCulture); }
        }

        internal static string RES_STR_INFO_0185
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0185", resourceCulture); }
        }

        internal static string RES_STR_INFO_0186
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0186", resourceCulture); }
        }

        internal static string RES_STR_INFO_0187
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0187", resourceCulture); }
        }

        internal static string RES_STR_INFO_0188
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0188", resourceCulture); }
        }

        internal static string RES_STR_INFO_0189
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0189", resourceCulture); }
        }

        internal static string RES_STR_INFO_0190
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0190", resourceCulture); }
        }

        internal static string RES_STR_INFO_0191
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0191", resourceCulture); }
        }

        internal static string RES_STR_INFO_0192
        {
            get { return ResourceManager.GetString("RES_STR_INFO_0192", resourceCulture); }
        }
    }
}
