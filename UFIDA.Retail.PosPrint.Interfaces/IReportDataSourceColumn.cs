/*
 * One column of a data-source table: its name, display text, data type name, and a flag for values
 * that need decrypting.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 数据表的列
    /// </summary>
    public interface IReportDataSourceColumn
    {
        string Name { get; set; }

        string Text { get; set; }

        string DataType { get; set; }

        /// <summary>列值是否加密保存，打印时解密</summary>
        bool Decrypt { get; set; }
    }
}
