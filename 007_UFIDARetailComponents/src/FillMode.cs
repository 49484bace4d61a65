/*
 * Names four fill modes, numbered 0 to 3, with zero as Title.
 */
namespace UFIDA.Retail.Components
{
    public enum FillMode
    {
        Title = 0,
        Center = 1,
        Struk = 2,
        Zoom = 3
    }
}
