/*
 * Answers the "yilianreport" query. It decrypts the store's filter XML and reads an optional brand
 * ID. It then loads the WXDataSync progress rows for that brand, or for every brand, and returns
 * them encoded as a DataSet reply. Any failure along the way becomes an Error reply instead.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using UFIDA.Retail.Utility;

/// <summary>
/// Handler "yilianreport": reports how far the member cloud's sync has got, per brand and item
/// (WXDataSync), optionally for one brand (filter fchrBrandID).
/// </summary>
public class TaldaVelReportHandler : WebServiceHandlerBase
{
    public override string GetResult(string queryXml)
    {
        try
        {
            string queryDecryptXml = DESCryptoServiceHelper.Decrypt(queryXml);
            string brandID = XmlHelper.GetQueryFieldValue(queryDecryptXml, "fchrBrandID");
            DataSet ds = new DataSet();
            using (SqlConnection conn = new SqlConnection(DatabaseUtility.GetBackConnectionString()))
            using (SqlCommand cmd = new SqlCommand("SELECT fchrItem, fchrBrandID, fdtmLastSyncDate, fdtmExecDate FROM WXDataSync WHERE @brand IS NULL OR fchrBrandID = @brand ORDER BY fchrBrandID, fchrItem", conn))
            using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
            {
                // An empty or missing brand is sent as NULL, so the "@brand IS NULL" branch of the
                // WHERE matches every row; a given brand matches only its own rows.
                cmd.Parameters.AddWithValue("@brand", string.IsNullOrEmpty(brandID) ? (object)DBNull.Value : brandID);
                adapter.Fill(ds);
            }
            return NetworkUtility.EncodeDataSet(ds);
        }
        catch (Exception ex)
        {
            Logger.WriteLine(ex.Message);
            // The error text is Base64 of its UTF-8 bytes, the same Error shape the web service
            // itself returns when a handler throws.
            return "<WebSeriveResult><Error>" + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(ex.Message)) + "</Error></WebSeriveResult>";
        }
    }
}
