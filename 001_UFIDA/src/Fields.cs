/// <summary>
/// The filter field names of the store's e-commerce order requests (O2O).
/// </summary>
public static class Fields
{
    public const string ExchangeID = "ExchangeID";
    public const string AccountID = "AccountID";
    public const string fchrStoreDefineID = "fchrStoreDefineID";
    public const string fintType = "fintType";
    public const string ecOrderID = "ecOrderID";
    public const string fchrECOrderID = "fchrECOrderID";
    public const string fchrECOrderCode = "fchrECOrderCode";
}

/// <summary>
/// The filter field names of the store's e-commerce order query.
/// </summary>
public static class EcOrderFilter
{
    public const string startdate = "startdate";
    public const string enddate = "enddate";
    public const string cusperson = "cusperson";
    public const string mobileno = "mobileno";
    public const string tradecode = "tradecode";
    public const string memberno = "memberno";
    public const string backwaybillcode = "backwaybillcode";
    public const string items = "items";
    public const string StoreCode = "StoreCode";
    public const string WarehouseId = "WarehouseId";
}
