/// <summary>
/// Base for back-system sources that return store stock data as a DataSet.
/// </summary>
public abstract class BackSystemAgent { 
    public abstract System.Data.DataSet GetStoreStocks(StoreStocksBackSystemArgs args);
}
