namespace UFIDA.Retail.Components.Properties {
    /// <summary>
    ///   一个强类型的资源类，用于查找本地化的字符串等。
    /// </summary>
    // 此类是由 StronglyTypedResourceBuilder
    // 类通过类似于 ResGen 或 Visual Studio 的工具自动生成的。
    // 若要添加或移除成员，请编辑 .ResX 文件，然后重新运行 ResGen
    // (以 /str 作为命令选项)，或重新生成 VS 项目。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        /// <summary>
        ///   返回此类使用的缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.Components.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   为所有资源查找重写当前线程的 CurrentUICulture 属性。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap botback_bg {
            get {
                object obj = ResourceManager.GetObject("botback_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap botLeft_bg {
            get {
                object obj = ResourceManager.GetObject("botLeft_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap botRight_bg {
            get {
                object obj = ResourceManager.GetObject("botRight_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap btnClear {
            get {
                object obj = ResourceManager.GetObject("btnClear", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap btnExit {
            get {
                object obj = ResourceManager.GetObject("btnExit", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap btnOK {
            get {
                object obj = ResourceManager.GetObject("btnOK", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap btnSelect {
            get {
                object obj = ResourceManager.GetObject("btnSelect", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtn {
            get {
                object obj = ResourceManager.GetObject("formBtn", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtn_a {
            get {
                object obj = ResourceManager.GetObject("formBtn_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnClear {
            get {
                object obj = ResourceManager.GetObject("formBtnClear", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnClear_a {
            get {
                object obj = ResourceManager.GetObject("formBtnClear_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnClear_b {
            get {
                object obj = ResourceManager.GetObject("formBtnClear_b", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnNormal {
            get {
                object obj = ResourceManager.GetObject("formBtnNormal", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnNormal_a {
            get {
                object obj = ResourceManager.GetObject("formBtnNormal_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnNormal_gray {
            get {
                object obj = ResourceManager.GetObject("formBtnNormal_gray", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnSearch {
            get {
                object obj = ResourceManager.GetObject("formBtnSearch", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnSearch_a {
            get {
                object obj = ResourceManager.GetObject("formBtnSearch_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnSearch_b {
            get {
                object obj = ResourceManager.GetObject("formBtnSearch_b", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formBtnSearch_gray {
            get {
                object obj = ResourceManager.GetObject("formBtnSearch_gray", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formClose {
            get {
                object obj = ResourceManager.GetObject("formClose", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formClose_a {
            get {
                object obj = ResourceManager.GetObject("formClose_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formHead_bg {
            get {
                object obj = ResourceManager.GetObject("formHead_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formLeft_bg {
            get {
                object obj = ResourceManager.GetObject("formLeft_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap formRight_bg {
            get {
                object obj = ResourceManager.GetObject("formRight_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap headBack_bg {
            get {
                object obj = ResourceManager.GetObject("headBack_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap headBar_bg {
            get {
                object obj = ResourceManager.GetObject("headBar_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap headLeft_bg {
            get {
                object obj = ResourceManager.GetObject("headLeft_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap headRight_bg {
            get {
                object obj = ResourceManager.GetObject("headRight_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap iconBg {
            get {
                object obj = ResourceManager.GetObject("iconBg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap iconBg_a {
            get {
                object obj = ResourceManager.GetObject("iconBg_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap iconBg_ho {
            get {
                object obj = ResourceManager.GetObject("iconBg_ho", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap pageBtnCz_bg {
            get {
                object obj = ResourceManager.GetObject("pageBtnCz_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap pageBtnCz_bg_a {
            get {
                object obj = ResourceManager.GetObject("pageBtnCz_bg_a", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap pageDnIcon {
            get {
                object obj = ResourceManager.GetObject("pageDnIcon", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap pageUpIcon {
            get {
                object obj = ResourceManager.GetObject("pageUpIcon", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap tableData_bg_h {
            get {
                object obj = ResourceManager.GetObject("tableData_bg_h", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap tableHead_bg {
            get {
                object obj = ResourceManager.GetObject("tableHead_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap tableNum_bg {
            get {
                object obj = ResourceManager.GetObject("tableNum_bg", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
        
        /// <summary>
        ///   查找 System.Drawing.Bitmap 类型的已本地化资源。
        /// </summary>
        internal static System.Drawing.Bitmap tableNum_bg_h {
            get {
                object obj = ResourceManager.GetObject("tableNum_bg_h", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
