namespace UFIDA.Retail.TouchKeys
{
    /// <summary>
    ///   一个强类型的资源类，用于查找本地化的字符串等。
    /// </summary>
    // 此类是由 StronglyTypedResourceBuilder
    // 类通过类似于 ResGen 或 Visual Studio 的工具自动生成的。
    // 若要添加或移除成员，请编辑 .ResX 文件，然后重新运行 ResGen
    // （以 /str 作为命令选项），或重新生成 VS 项目。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class UFIDA_Retail_TouchKeys
    {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal UFIDA_Retail_TouchKeys()
        {
        }
        
        /// <summary>
        ///   返回此类使用的缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.TouchKeys.UFIDA.Retail.TouchKeys", typeof(UFIDA_Retail_TouchKeys).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   使用此强类型资源类，为所有资源查找
        ///   重写当前线程的 CurrentUICulture 属性。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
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
        
        /// <summary>
        ///   查找类似“0”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn0_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn0_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“1”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“2”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“3”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn3_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“4”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn4_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“5”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn5_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“6”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn6_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“7”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn7_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“8”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn8_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“9”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btn9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btn9_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“A”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnA_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnA_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“B”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnB_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnB_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“退格”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnBack_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnBack_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“退格”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnBack2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnBack2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“C”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnC_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnC_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Cap”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnCap_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnCap_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“关闭”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnClose_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnClose_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“D”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnD_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnD_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“E”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnE_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnE_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Ent”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnENT_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnENT_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“F”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnF_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnF_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“G”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnG_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnG_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“H”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnH_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnH_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“I”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnI_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnI_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“J”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnJ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnJ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“K”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnK_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“L”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnL_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnL_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“M”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnM_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnM_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“挂起”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnMode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnMode_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“挂起”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnMode2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnMode2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“N”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnN_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnN_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“0”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM0_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM0_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“1”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“10”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM10_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“100”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM100_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM100_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“2”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“3”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM3_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“4”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM4_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“5”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM5_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“50”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM50_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM50_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“6”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM6_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“7”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM7_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“8”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM8_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“9”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUM9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUM9_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“.”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUMDot_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUMDot_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“.”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUMDot2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUMDot2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“回车”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUMENT_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUMENT_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“-”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnNUMMinus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnNUMMinus_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“O”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnO_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnO_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“P”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnP_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnP_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Q”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnQ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnQ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“R”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnR_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnR_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“S”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnS_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnS_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“T”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnT_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnT_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“U”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnU_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnU_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“V”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnV_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnV_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“W”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnW_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnW_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“X”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnX_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnX_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Y”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnY_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnY_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Z”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_btnZ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_btnZ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“虚拟键盘”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormKeyboard_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormKeyboard_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“语言包加载界面”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_FormLanguage_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_FormLanguage_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“0”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn0_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn0_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“1”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“2”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“3”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn3_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“4”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn4_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“5”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn5_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“6”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn6_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“7”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn7_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“8”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn8_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“9”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btn9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btn9_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“A”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnA_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnA_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“B”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnB_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnB_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“退格”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnBack_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnBack_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“C”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnC_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnC_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Cap”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnCap_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnCap_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“D”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnD_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnD_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“.”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnDot_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnDot_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“E”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnE_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnE_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“ENT”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnEnt_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnEnt_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“F”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnF_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnF_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“G”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnG_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnG_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“H”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnH_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnH_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“I”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnI_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnI_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“J”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnJ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnJ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“K”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnK_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnK_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“L”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnL_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnL_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“M”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnM_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnM_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Mode”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnMode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnMode_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“N”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnN_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnN_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“0”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum0_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum0_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“1”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum1_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum1_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“10”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum10_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum10_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“100”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum100_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum100_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“2”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum2_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum2_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“20”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum20_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum20_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“3”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum3_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum3_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“4”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum4_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum4_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“5”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum5_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum5_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“50”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum50_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum50_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“6”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum6_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum6_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“7”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum7_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum7_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“8”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum8_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum8_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“9”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNum9_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNum9_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“退格”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNumBack_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNumBack_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“.”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNumDot_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNumDot_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“ENT”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNumEnt_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNumEnt_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“-”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNumMinus_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNumMinus_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“挂起”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnNumMode_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnNumMode_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“O”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnO_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnO_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“P”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnP_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnP_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Q”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnQ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnQ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“R”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnR_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnR_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“S”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnS_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnS_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“T”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnT_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnT_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“U”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnU_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnU_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“V”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnV_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnV_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“W”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnW_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnW_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“X”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnX_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnX_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Y”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnY_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnY_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“Z”的本地化字符串。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_btnZ_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_btnZ_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“RetailTouchKeyBoard”的本地化字符串（KeyboardControl 按此标题查找键盘窗口）。
        /// </summary>
        internal static string RES_STR_CONTROL_UFormKeyboard_Text {
            get {
                return ResourceManager.GetString("RES_STR_CONTROL_UFormKeyboard_Text", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“中文”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0001 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0001", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“数字”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0002 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0002", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“英文”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0003 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“加载虚拟键盘异常：{0}”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0004 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“虚拟键盘”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0005 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
            }
        }
        
        /// <summary>
        ///   查找类似“键盘”的本地化字符串。
        /// </summary>
        internal static string RES_STR_INFO_0006 {
            get {
                return ResourceManager.GetString("RES_STR_INFO_0006", resourceCulture);
            }
        }
    }
}
