namespace UFIDA.Retail.RetailReceipt.Styles
{
    /// <summary>
    /// PixelHigher covers resolutions above 1024X768. Pixel800X600 also serves as the fallback for
    /// other sizes.
    /// </summary>
    public enum PixelType
    {
        /// <summary>
        /// 800X600 and others
        /// </summary>
        Pixel800X600 = 0,
        /// <summary>
        /// 1024X768
        /// </summary>
        Pixel1024X768 = 1,
        PixelHigher = 2
    }

    /// <summary>
    /// 分辨率设置
    /// </summary>
    struct StyleSetting
    {
        /// <summary>
        /// 宽
        /// </summary>
        private int width;

        /// <summary>
        /// 长
        /// </summary>
        private int height;

        private float FontSize;

        /// <summary>
        /// 可显示行数
        /// </summary>
        private int lines;
    }
}
