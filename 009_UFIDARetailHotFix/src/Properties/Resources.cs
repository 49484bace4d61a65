namespace UFIDA.Retail.HotFix.Properties
{
    /// <summary>
    /// 向导页面的图片（Properties\Resources.resx）
    /// </summary>
    internal class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources()
        {
        }

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new global::System.Resources.ResourceManager("UFIDA.Retail.HotFix.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static global::System.Drawing.Bitmap Left_en
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("Left_en", resourceCulture); }
        }

        internal static global::System.Drawing.Bitmap Top_cn
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("Top_cn", resourceCulture); }
        }

        internal static global::System.Drawing.Bitmap Top_en
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("Top_en", resourceCulture); }
        }
    }
}
