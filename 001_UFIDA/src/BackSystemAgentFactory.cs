/*
 * Chooses the stock query agent for an organization by reading its BackSystem value from the
 * setting table and mapping it to an agent class. An empty account ID throws, while a missing
 * setting row or an unrecognized value returns null.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

/// <summary>
/// BackSystemAgentFactory 的摘要说明
///实例化周边库存查询代理工厂类
/// </summary>
public class BackSystemAgentFactory
{
    public BackSystemAgentFactory()
    {
    }

    public static BackSystemAgent GetBackSystemAgent(string accountID)
    {
        if (string.IsNullOrEmpty(accountID)) throw new InvalidOperationException("门店传输的机构ID为空，周边库存查询工厂无法实例化查询类。");
        string sqlCmdText = string.Format("SELECT fchrValue FROM setting WHERE fchrParamterCode ='{0}' AND fchrAccountID='{1}'", "BackSystem", accountID.Replace("'", "''"));
        object obj = DatabaseUtility.ExecuteScalar(sqlCmdText);

        if (obj == null) return null;

        // ToUpper makes the match case-insensitive, so a stored value of nc5x selects
        // NCBackSystemAgent.
        string accountType = obj.ToString().ToUpper();
        switch (accountType)
        {
            case "DRP860":
                return new DRPBackSystemAgent();
            case "U8SCM":
                return new U8BackSystemAgent();
            case "NC5X":
                return new NCBackSystemAgent();
        }
        return null;
    }
}
