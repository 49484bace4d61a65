namespace UFIDA.Retail.NPos.DigitalScale
{
    public delegate void DigitalScaleDataChangeEventHandler(object sender, DigitalScaleEventArgs  e);


    /// <summary>
    /// Byte order of the scale data. Positive, the first member, is the default.
    /// </summary>
    public enum DataSequence
    {
        /// <summary>
        /// 高位在前，低位在后
        /// </summary>
        Positive,
        /// <summary>
        /// 低位在前，高位在后
        /// </summary>
        Reverse
    }
    /// <summary>
    /// Stable is the zero value and therefore the default for unset fields.
    /// </summary>
    public enum DataSendMode
    {
        /// <summary>
        /// 称重稳定时发送
        /// </summary>
        Stable,
        /// <summary>
        /// 实时发送
        /// </summary>
        Continuous
    }
}
