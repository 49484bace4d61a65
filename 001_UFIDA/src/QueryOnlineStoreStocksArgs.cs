/// <summary>
/// 查询门店周边库存参数
/// </summary>
public class QueryOnlineStoreStocksArgs
{
    /// <summary>
    /// Every member is a plain string with no parsing or validation, so flags such as
    /// ShowQuantityIsZero carry whatever text the caller sets.
    /// </summary>
    private string storeID;
    private string itemIDs;
    private string showQuantityIsZero;
    private string showPosition;


    public string ItemIDs
    {
        get { return itemIDs; }
        set { itemIDs = value; }
    }


    public string StoreID
    {
        get { return storeID; }
        set { storeID = value; }
    }


    public string ShowQuantityIsZero
    {
        get { return showQuantityIsZero; }
        set { showQuantityIsZero = value; }
    }


    public string ShowPosition
    {
        get { return showPosition; }
        set { showPosition = value; }
    }
}
