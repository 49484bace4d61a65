/*
 * Layout elements that sit inside a row carry their own width and height on top of the
 * ILayoutElement tree contract.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 行中的元素（文本、线、图片、条码、二维码），有自己的宽和高
    /// </summary>
    public interface IChildLayoutElement : ILayoutElement
    {
        int Width { get; set; }

        int Height { get; set; }
    }
}
