/// 
/// StoreStocksBackSystemArgs 的摘要说明
/// 
public class StoreStocksBackSystemArgs
{
    /// <summary>
    /// Each property stores exactly what it is given, with no parsing or checks, and is null until
    /// set.
    /// </summary>
    private string queryXml;

    public string QueryXml
    {
        get { return queryXml; }
        set { queryXml = value; }
    }
    private string _orgID;

    public string OrgID
    {
        get { return _orgID; }
        set { _orgID = value; }
    }
    /// <summary>
    /// Item and adjacent-store lists are held as single strings, so the caller and the consuming
    /// agent must agree on any separator format.
    /// </summary>
    private string itemIDs;

    public string ItemIDs
    {
        get { return itemIDs; }
        set { itemIDs = value; }
    }
    private string adjacentStoreIDs;

    public string AdjacentStoreIDs
    {
        get { return adjacentStoreIDs; }
        set { adjacentStoreIDs = value; }
    }
    /// <summary>
    /// These switches are strings rather than booleans, so their accepted values are whatever the
    /// consuming agent compares against.
    /// </summary>
    private string showQuantityIsZero;

    public string ShowQuantityIsZero
    {
        get { return showQuantityIsZero; }
        set { showQuantityIsZero = value; }
    }
    private string showPosition;

    public string ShowPosition
    {
        get { return showPosition; }
        set { showPosition = value; }
    }
    private string itemCDefs;

    public string ItemCDefs
    {
        get { return itemCDefs; }
        set { itemCDefs = value; }
    }

    public StoreStocksBackSystemArgs()
    {
    }
}
