namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 键盘按钮的样式
    /// </summary>
    class ButtonImage
    {
        /// <summary>
        /// 鼠标滑动到button时的背景样式
        /// </summary>
        public static readonly System.Drawing.Bitmap Button_Hight = global::UFIDA.Retail.ControlPanel.Properties.Resources.eKeyBtn_h;

        /// <summary>
        /// 鼠标点击或键盘按下时button的样式
        /// </summary>
        public static readonly System.Drawing.Bitmap Button_Click = global::UFIDA.Retail.ControlPanel.Properties.Resources.eKeyBtn_a;
    }
}
