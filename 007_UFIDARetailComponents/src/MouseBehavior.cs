/*
 * Mouse states from Normal to MouseLeave, numbered zero to four.
 */
namespace UFIDA.Retail.Components
{
    public enum MouseBehavior
    {
        Normal = 0,
        MouseDown = 1,
        MouseUp = 2,
        MouseEnter = 3,
        MouseLeave = 4
    }
}
