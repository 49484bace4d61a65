namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// Which corners of a rectangle are rounded when a region is built. LightBound uses Top and
    /// Bottom for the frame's end rows, and the splash screen uses All.
    /// </summary>
    public enum RoundStyle
    {
        /// <summary>
        /// Specifies no rounding.
        /// </summary>
        None,
        /// <summary>
        /// Specifies top-left, top-right,bottom- left ,and bottom-right rounding.
        /// </summary>
        All,
        /// <summary>
        /// Specifies top-left rounding.
        /// </summary>
        Left,
        /// <summary>
        /// Specifies top-right rounding.
        /// </summary>
        Right,
        /// <summary>
        /// Specifies top-left and top-right rounding.
        /// </summary>
        Top,
        /// <summary>
        /// Specifies bottom- left ,and bottom-right rounding.
        /// </summary>
        Bottom,
        /// <summary>
        /// Specifies bottom-left rounding.
        /// </summary>
        BottomLeft,
        /// <summary>
        /// Specifies bottom-right rounding.
        /// </summary>
        BottomRight
    }
}
