/// 
///StoreInfo 的摘要说明
/// 
public class StoreInfo
{
    /// <summary>
    /// Plain holder for a store's ID and IP; the setters store any value, including null.
    /// </summary>
    private string _ID;

    public string ID
    {
        get { return _ID; }
        set { _ID = value; }
    }
    private string _IP;

    public string IP
    {
        get { return _IP; }
        set { _IP = value; }
    }
    public StoreInfo()
    {
    }
}
