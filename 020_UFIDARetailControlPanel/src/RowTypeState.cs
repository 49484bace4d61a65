namespace UFIDA.Retail.ControlPanel
{
    /// <summary>
    /// 每行数据类型的状态
    /// </summary>
    public enum RowTypeState
    {
        /// <summary>
        /// 无
        /// </summary>
        None=0,
        /// <summary>
        /// 部门
        /// </summary>
        Squad=1,
        /// <summary>
        /// 收银员
        /// </summary>
        Operator=2,
        /// <summary>
        /// 密码
        /// </summary>
        Password=3,
        /// <summary>
        /// 帐套
        /// </summary>
        Account=4,
        /// <summary>
        /// 当前日期
        /// </summary>
        Date=5,
        /// <summary>
        /// 当前语言
        /// </summary>
        Language=6
    }
}
