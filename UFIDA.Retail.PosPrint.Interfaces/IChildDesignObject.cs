/*
 * Contract for designer objects of elements inside a row: beyond IDesignObject, they can be
 * selected directly and can attach or detach their own event handlers.
 */
namespace UFIDA.Retail.PosPrint.Interfaces
{
    /// <summary>
    /// 行中元素（文本、线、图片、条码）的设计对象
    /// </summary>
    public interface IChildDesignObject : IDesignObject
    {
        void Select();

        void RegisterEvents();

        void UnregisterEvents();
    }
}
