/*
 * Maps an organization's BackSystem setting to the requisition query agent for that back-end
 * system. The lookup matches the stock query factory but returns RequireStocks agent classes.
 */
using System;

/// 
/// RequireStocksBackSystemAgentFactory 的摘要说明
/// 
public class RequireStocksBackSystemAgentFactory
{

    /// <summary>
    /// 根据机构ID从setting表中获取参数设置，实例化一个总部数据查询对象。
    /// </summary>
    /// <param name="accountID">机构ID。</param>
    /// <returns>实例化后的总部查询对象。</returns>
    public static RequireStocksBackSystemAgent GetBackSystemAgent(string accountID)
    {
        if (string.IsNullOrEmpty(accountID)) throw new InvalidOperationException("门店传输的机构ID为空，要货查询工厂无法实例化查询类。");
        string sqlCmdText = string.Format("SELECT fchrValue FROM setting WHERE fchrParamterCode ='{0}' AND fchrAccountID='{1}'", "BackSystem", accountID.Replace("'", "''"));
        string accountType = DatabaseUtility.ExecuteScalar(sqlCmdText, true);
        // Matching ignores case, and a value other than the three listed yields null. An empty
        // account ID throws before the query runs.
        accountType = accountType.ToUpper();
        switch (accountType)
        {
            case "DRP860":
                return new DRP860RequireStocksBackSystemAgent();
            case "NC5X":
                return new NC5XRequireStocksBackSystemAgent();
            case "U8SCM":
                return new U8SCMRequireStocksBackSystemAgent();
        }
        return null;
    }

}
