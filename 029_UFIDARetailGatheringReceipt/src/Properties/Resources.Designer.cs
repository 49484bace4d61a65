namespace UFIDA.Retail.GatheringReceipt.Properties
{

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    internal class Resources
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources()
        {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("UFIDA.Retail.GatheringReceipt.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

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

        internal static global::System.Drawing.Bitmap btnClose
        {
            get
            {
                object obj = ResourceManager.GetObject("btnClose", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }

        internal static global::System.Drawing.Bitmap btnClose1
        {
            get
            {
                object obj = ResourceManager.GetObject("btnClose1", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }

        internal static global::System.Drawing.Bitmap btnDel
        {
            get
            {
                object obj = ResourceManager.GetObject("btnDel", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }

        internal static global::System.Drawing.Bitmap btnDelete
        {
            get
            {
                object obj = ResourceManager.GetObject("btnDelete", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }

        internal static global::System.Drawing.Bitmap close
        {
            get
            {
                object obj = ResourceManager.GetObject("close", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }

        internal static global::System.IO.UnmanagedMemoryStream InputPW0
        {
            get
            {
                return ResourceManager.GetStream("InputPW0", resourceCulture);
            }
        }

        internal static global::System.IO.UnmanagedMemoryStream InputPW1
        {
            get
            {
                return ResourceManager.GetStream("InputPW1", resourceCulture);
            }
        }

        internal static global::System.IO.UnmanagedMemoryStream InputPW2
        {
            get
            {
                return ResourceManager.GetStream("InputPW2", resourceCulture);
            }
        }

        internal static global::System.Drawing.Bitmap zhidao_icon_256
        {
            get
            {
                object obj = ResourceManager.GetObject("zhidao_icon_256", resourceCulture);
                return ((global::System.Drawing.Bitmap)(obj));
            }
        }
    }
}
