/*
 * Picks the input-box background bitmap for a row by its place in a stack of rows: top, middle or
 * bottom.
 */
namespace UFIDA.Retail.ControlPanel
{
    //根据输入方式的不同，其背景该部分进行相应的变化
    class RowBackgroundImange
    {
        //用于设置用户输入的背景框
        public static System.Drawing.Bitmap GetRowBackgroundImange(RowDockStopStyle dockStopStyle)
        {
            switch (dockStopStyle)
            {
                case RowDockStopStyle.Top:
                    return UFIDA.Retail.ControlPanel.EveryRowImage.RowBackground.Intput_Top;
                case RowDockStopStyle.Middle:
                    return UFIDA.Retail.ControlPanel.EveryRowImage.RowBackground.Intput_Mid;
                case RowDockStopStyle.Bottom:
                    return UFIDA.Retail.ControlPanel.EveryRowImage.RowBackground.Intput_Bottom;
                // Any other RowDockStopStyle gives null, so callers must allow for no background.
                default:
                    return null;
            }
        }
    }
}
