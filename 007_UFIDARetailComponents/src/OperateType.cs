using System;
namespace UFIDA.Retail.Components
{
    /// <summary>
    /// Bit flags; All (31) is the OR of the five operations.
    /// </summary>
    [Flags()]
    public enum OperateType
    {
        None = 0,
        SingleInput = 1,
        ModifyInput = 2,
        BatchInput = 4,
        CheckInput = 8,
        Delete = 16,
        All = 31,
        /// <summary>
        /// Entering serial numbers on a voucher (录入序列号; ADD on the sale screen): single, modify,
        /// batch and delete, without the check entry.
        /// </summary>
        DataInput = SingleInput | ModifyInput | BatchInput | Delete,
        ADD = DataInput
    }
}
