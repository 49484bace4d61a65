using System;
using System.Data.SqlClient;

/// <summary>
/// Turns the retail system's IDs into the codes the NC back system knows, and item codes back into
/// item IDs, through the code/ID map InterconvertList of the organization given to Init.
/// </summary>
public class CodeIDForNC
{
    private string orgID;

    public void Init(string orgID)
    {
        this.orgID = orgID;
    }

    /// <summary>The code mapped to this ID; the ID itself when none is.</summary>
    public string RMID2NCCode(string rmID)
    {
        object code = Scalar("SELECT TOP 1 fchrCodeValue FROM InterconvertList WHERE fchrIDValue = @value ORDER BY CASE WHEN fchrAccountID = @account THEN 0 ELSE 1 END", rmID, orgID);
        return code == null || code == DBNull.Value ? rmID : code.ToString();
    }

    /// <summary>The code mapped to this ID in the organization with this code.</summary>
    public string RMID2NCCode(string orgCode, string rmID)
    {
        object code = Scalar("SELECT TOP 1 l.fchrCodeValue FROM InterconvertList l INNER JOIN Organization o ON o.fchrAccountID = l.fchrAccountID WHERE l.fchrIDValue = @value AND o.fchrOrgCode = @account", rmID, orgCode);
        return code == null || code == DBNull.Value ? RMID2NCCode(rmID) : code.ToString();
    }

    /// <summary>The organization (account) that the warehouse belongs to.</summary>
    public string GetWarehouseAccountID(string warehouseID)
    {
        object account = Scalar("SELECT TOP 1 fchrAccountID FROM Warehouse WHERE fchrWarehouseID = @value", warehouseID, orgID);
        return account == null || account == DBNull.Value ? orgID : account.ToString();
    }

    /// <summary>The ID of the item with this code; the code itself when none has it.</summary>
    public string NCCode2RMID(string ncCode)
    {
        object id = Scalar("SELECT TOP 1 fchrIDValue FROM InterconvertList WHERE fchrRecordName = 'Inventory' AND fchrCodeValue = @value AND fchrAccountID = @account", ncCode, orgID);
        return id == null || id == DBNull.Value ? ncCode : id.ToString();
    }

    private static object Scalar(string sql, string value, string account)
    {
        using (SqlConnection conn = new SqlConnection(DatabaseUtility.GetBackConnectionString()))
        using (SqlCommand cmd = new SqlCommand(sql, conn))
        {
            cmd.Parameters.AddWithValue("@value", (object)value ?? DBNull.Value);
            cmd.Parameters.AddWithValue("@account", (object)account ?? DBNull.Value);
            conn.Open();
            return cmd.ExecuteScalar();
        }
    }
}
