namespace UFIDA.Retail.Interfaces
{
    /// <summary>
    /// 可以给行着色的表格
    /// </summary>
    public interface IColorableDataGrid
    {
    }
}
