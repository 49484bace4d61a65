namespace UFIDA.Retail.PosPrint.Interfaces
{
    public interface IDesignObject
    {
    }
}
