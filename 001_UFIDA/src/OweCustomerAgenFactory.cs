/*
 * Picks an owe-customer agent for an account by reading that account's BackSystem value from the
 * setting table. It then matches the value against three back-end codes and creates the matching
 * agent.
 */
using System;


public class OweCustomerAgenFactory
{
    public static IOweCustomerAgent GetOweCustomerAgent(string accountID)
    {
        if (string.IsNullOrEmpty(accountID))
        {
            throw new InvalidOperationException("门店传输的机构ID为空，周边库存查询工厂无法实例化查询类。");
        }

        // Single quotes in the ID are doubled so they stay inside the SQL literal, e.g. a'b
        // becomes a''b.
        string backSystemSql = string.Format("SELECT fchrValue FROM setting WHERE fchrParamterCode ='{0}' AND fchrAccountID='{1}'", 
                                                                    "BackSystem",
                                                                     accountID.Replace("'", "''"));
        object backSystemObj =  DatabaseUtility.ExecuteScalar(backSystemSql);

        // A missing setting row or an unknown code yields null rather than an exception.
        if (backSystemObj == null)
            return (IOweCustomerAgent)null;

        // Upper-casing lets stored values such as drp860 match.
        switch (backSystemObj.ToString().ToUpper())
        {
            case "DRP860":
                return new DRP860OweCustomerAgent();

            case "U8SCM":
                return new U8SCMOweCustomerAgent();

            case "NC5X":
               return new NCOweCustomerAgent();  

            default :
                return (IOweCustomerAgent)null;              

        }      
    }
}
