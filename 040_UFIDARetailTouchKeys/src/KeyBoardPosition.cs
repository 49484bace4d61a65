/*
 * Enumerates five named positions: a center and four directions.
 */
namespace UFIDA.Retail.TouchKeys
{
    public enum KeyBoardPosition
    {
        Center,
        Top,
        Bottom,
        Left,
        Right
    }
}
