/*
 * Defines the commands a detail dialog can raise, with explicit values 0 to 15. They cover moving
 * between main documents, serial numbers, finish, exit, delete, temporary save, a group of saving
 * commands and Undefined. The file also defines the handler delegate that receives a
 * DetailCommandEventArgs.
 */
using System.Security.Permissions;

namespace UFIDA.Retail.Components
{
    public enum DetailCommand
    {
        /// <summary>
        /// 下一主单据
        /// </summary>
        Next = 0,
        /// <summary>
        /// 上一主单据
        /// </summary>
        Previous = 1,
        /// <summary>
        /// 第一主单据
        /// </summary>
        First = 2,
        /// <summary>
        /// 最后主单据
        /// </summary>
        Last = 3,
        SerialNumber = 4,
        Finish = 5,
        Exit = 6,
        Delete = 7,
        TempSave = 8,
        Undefined = 9,
        /// <summary>
        /// 确定、保存、新增、修改、写入表格业务数据：明细框中都由“完成”按钮保存当前编辑的行
        /// </summary>
        Ok = 10,
        Save = 11,
        Add = 12,
        New = 13,
        Edit = 14,
        SetGridBizData = 15
    }

    public delegate void DetailCommandEventHandler(object sender, DetailCommandEventArgs e);

}
