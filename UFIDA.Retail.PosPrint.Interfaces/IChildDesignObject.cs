namespace UFIDA.Retail.PosPrint.Interfaces
{
    public interface IChildDesignObject
    {
    }
}
