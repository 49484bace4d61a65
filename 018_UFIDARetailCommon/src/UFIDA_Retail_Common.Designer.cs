namespace UFIDA.Retail.Common {


	/// <summary>
	///   一个强类型的资源类，用于查找本地化的字符串等。
	/// </summary>
	[global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
	[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
	[global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
	class UFIDA_Retail_Common {
		
		private static global::System.Resources.ResourceManager resourceMan;
		
		private static global::System.Globalization.CultureInfo resourceCulture;
		
		internal UFIDA_Retail_Common() {
		}
		
		/// <summary>
		///   返回此类使用的缓存的 ResourceManager 实例。
		/// </summary>
		internal static global::System.Resources.ResourceManager ResourceManager {
			get {
				if (object.ReferenceEquals(resourceMan, null)) {
					global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Common.UFIDA.Retail.Common", typeof(UFIDA_Retail_Common).Assembly);
					resourceMan = temp;
				}
				return resourceMan;
			}
		}
		
		/// <summary>
		///   使用此强类型资源类，为所有资源查找
		///   重写当前线程的 CurrentUICulture 属性。
		/// </summary>
		internal static global::System.Globalization.CultureInfo Culture {
			get {
				return resourceCulture;
			}
			set {
				resourceCulture = value;
			}
		}
		
		/// <summary>
		///   查找类似 确定 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormMessageBox_btnOK_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormMessageBox_btnOK_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 零售助手 的本地化字符串。
		/// </summary>
		internal static string RES_STR_CONTROL_FormMessageBox_Text {
			get {
				return ResourceManager.GetString("RES_STR_CONTROL_FormMessageBox_Text", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 标准版 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0003 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0003", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 医药食品版 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0004 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0004", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 三级组织版 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0005 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0005", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 零售助手 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0010 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0010", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 门店零售 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0011 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0011", resourceCulture);
			}
		}
		
		/// <summary>
		///   查找类似 版权所有 的本地化字符串。
		/// </summary>
		internal static string RES_STR_INFO_0012 {
			get {
				return ResourceManager.GetString("RES_STR_INFO_0012", resourceCulture);
			}
		}
	}
}
