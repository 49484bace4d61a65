/*
 * Declares the contract a back-end adapter implements and a set of exchange helpers. The helpers
 * log each step of a data item through System.Diagnostics.Trace, save exchanged XML to a file,
 * read a voucher's owning account and set its export flag in the back-office database, unpack
 * Base64 GZip text, and run XSLT over exchange data. They keep no shared state. Each DataMonitor
 * call opens and disposes its own SqlConnection. File saving and SetExport report failures through
 * a ref error string, while GetVouchAccountID, GZipUtility and XsltHelper let exceptions reach the
 * caller.
 */
using System;
using System.Collections;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml;
using System.Xml.Xsl;

namespace UFIDA.Retail.BackendSystem
{
    /// <summary>
    /// The exchange server's contract with a back-end (ERP) adapter, which it loads by assembly and
    /// type name and drives with the data item's parameters.
    /// </summary>
    public interface IBackendSystem
    {
        Hashtable Params { get; set; }
        string UICultureName { get; set; }
        string ServerName { get; set; }
        string UserName { get; set; }
        string Password { get; set; }
        string ParamsString { get; set; }
        bool IsAuthRequired { get; }
        string ApplicationSystemName { get; }
        string BackConnection { get; set; }
        string CdxsConnection { get; set; }
        bool GetClients(out Hashtable Clients, out AccessStatus Status);
        bool GetDataEntrySupported(out Hashtable DataEntries, out AccessStatus Status);
        bool ReadDataEntry(string DataID, string inParams, string LastReturnValue, out string outXmlData, out string outParams, out AccessStatus Status);
        bool WriteDataEntry(string DataID, string inParams, string inXmlData, out string outParams, out AccessStatus Status);
    }

    /// <summary>The outcome of one adapter call.</summary>
    public class AccessStatus
    {
        public string id;
        public bool failed;
        public string description;
        public int lineInfo;
    }

    public enum LogDirection
    {
        ERPToRetail,
        RetailToERP,
        Export,
        OutSide,
        RM2MD,
        BackToPos,
        FROMPOSTOHEADQUARTERS
    }

    public enum LogStatus
    {
        Info,
        Send,
        Received,
        Running,
        End,
        Error,
        StartError,
        CommandCompleted,
        DataConversionCompleted,
        SendInterface,
        ReturnedInterfaceSucceed,
        ReturnedInterfaceError,
        Fail,
        FAILED,
        InitalizeFail,
        DealInputXmlFail,
        CreateOutPutXml,
        FoundRule,
        RM,
        MD,
        RM2AS,
        AS2RM,
        BEFORE_TRANSFORM,
        AFTER_TRANSFORM,
        TransStart,
        TransEnd
    }

    /// <summary>
    /// The exchange log of one data item: each step (direction, status, title and the data it
    /// moved) goes to the trace listeners the host configures.
    /// </summary>
    public class DataItemLog
    {
        private readonly string dataItemId;

        public DataItemLog(string dataItemId)
        {
            this.dataItemId = dataItemId;
        }

        public void AddDataItemLog(LogDirection direction, LogStatus status, string title, string content)
        {
            // A record is written only if a listener is registered in Trace.Listeners, and Trace
            // calls compile only when the TRACE symbol is defined. The time is local, and the
            // content starts on its own line after the title.
            Trace.WriteLine(string.Format("{0:yyyy-MM-dd HH:mm:ss} [{1}] {2} {3} {4}{5}{6}", DateTime.Now, dataItemId, direction, status, title, Environment.NewLine, content));
        }
    }

    /// <summary>Snapshots of exchanged data and the export marks on the back-office vouchers.</summary>
    public static class DataMonitor
    {
        /// <summary>Keeps a downloaded data set as the data item's file and hands on its XML.</summary>
        public static string SaveDataToBackServerForRead(string backConnection, string dataID, XmlDocument data, string dataFilePath, ref string error)
        {
            return SaveSnapshot(data, dataFilePath, ref error);
        }

        /// <summary>Keeps an uploaded data set as the data item's file and hands on its XML.</summary>
        public static string SaveDataToBackServer(string backConnection, string dataID, XmlDocument data, string dataFilePath, ref string error)
        {
            return SaveSnapshot(data, dataFilePath, ref error);
        }

        /// <summary>
        /// Writes the document only when a path is given, and returns OuterXml either way, so a
        /// skipped or failed save never stops the exchange. error is assigned only on failure, so
        /// on success it keeps whatever value the caller passed in.
        /// </summary>
        private static string SaveSnapshot(XmlDocument data, string dataFilePath, ref string error)
        {
            try
            {
                if (!string.IsNullOrEmpty(dataFilePath))
                {
                    string folder = Path.GetDirectoryName(dataFilePath);
                    // A bare file name gives an empty folder, so no directory is created and the
                    // file goes to the process's current directory. CreateDirectory does nothing
                    // when the folder already exists.
                    if (!string.IsNullOrEmpty(folder)) Directory.CreateDirectory(folder);
                    data.Save(dataFilePath);
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
            return data.OuterXml;
        }

        /// <summary>The organization (account) that owns the voucher; the given one when none is stored.</summary>
        public static string GetVouchAccountID(string backConnection, string mainTable, string primaryKey, string mainId, string accountID)
        {
            using (SqlConnection conn = new SqlConnection(backConnection))
            using (SqlCommand cmd = new SqlCommand(string.Format("SELECT fchrAccountID FROM [{0}] WHERE [{1}] = @id", mainTable, primaryKey), conn))
            {
                cmd.Parameters.AddWithValue("@id", mainId);
                conn.Open();
                // ExecuteScalar yields the first column of the first row. It returns null when no
                // row matches and DBNull when the stored account is NULL, and both cases fall back
                // to the caller's accountID.
                object value = cmd.ExecuteScalar();
                return value == null || value == DBNull.Value ? accountID : value.ToString();
            }
        }

        /// <summary>Marks the voucher as exported to the ERP.</summary>
        public static void SetExport(string backConnection, string accountID, string dataItemId, string mainTable, string primaryKey, string mainId, ref string error)
        {
            // A voucher matching no row, whether by a wrong id or another account, is updated zero
            // times and reports no error. Only exceptions set error.
            try
            {
                using (SqlConnection conn = new SqlConnection(backConnection))
                using (SqlCommand cmd = new SqlCommand(string.Format("UPDATE [{0}] SET fbitExport = 1 WHERE [{1}] = @id AND fchrAccountID = @account", mainTable, primaryKey), conn))
                {
                    cmd.Parameters.AddWithValue("@id", mainId);
                    cmd.Parameters.AddWithValue("@account", accountID);
                    conn.Open();
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                error = ex.Message;
            }
        }
    }

    /// <summary>Unpacks the ERP's compressed replies (Base64 text of GZip data).</summary>
    public class GZipUtility
    {
        public string DeCompressFromBase64String(string base64)
        {
            // The Base64 text is decoded to bytes, inflated as GZip and read as UTF-8. Bad Base64
            // throws FormatException and non-GZip bytes throw InvalidDataException. Disposing the
            // GZipStream also disposes the MemoryStream under it.
            using (GZipStream zip = new GZipStream(new MemoryStream(Convert.FromBase64String(base64)), CompressionMode.Decompress))
            using (StreamReader reader = new StreamReader(zip, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }
    }

    /// <summary>Runs a stylesheet over exchange data, with the data item's parameters and an extension object.</summary>
    public static class XsltHelper
    {
        /// <summary>
        /// A stylesheet reaches the extension object's public methods only through a prefix bound
        /// to exactly this URI.
        /// </summary>
        public const string ExtensionNamespace = "urn:ufsoft_retail_2_u8scm";

        public static string TransformData(string data, string xslFile, Hashtable parameters, object extensionObject)
        {
            StringWriter writer = new StringWriter();
            Transform(data, xslFile, parameters, extensionObject, writer);
            return writer.ToString();
        }

        public static void TransformDataToFile(string data, string xslFile, Hashtable parameters, object extensionObject, string targetFile)
        {
            // The target file is overwritten rather than appended, and is written as UTF-8 with a
            // byte-order mark.
            using (StreamWriter writer = new StreamWriter(targetFile, false, Encoding.UTF8))
            {
                Transform(data, xslFile, parameters, extensionObject, writer);
            }
        }

        private static void Transform(string data, string xslFile, Hashtable parameters, object extensionObject, TextWriter writer)
        {
            XslCompiledTransform xslt = new XslCompiledTransform();
            // The stylesheet is compiled on every call. XsltSettings(true, true) enables
            // document() and embedded script, and XmlUrlResolver resolves include, import and
            // document() URIs relative to the stylesheet.
            xslt.Load(xslFile, new XsltSettings(true, true), new XmlUrlResolver());
            XsltArgumentList args = new XsltArgumentList();
            if (parameters != null)
            {
                foreach (DictionaryEntry entry in parameters)
                {
                    // Each parameter goes in the empty namespace as a string, so the stylesheet
                    // declares a matching xsl:param. A null value becomes the empty string; for
                    // example, key StoreId with null gives $StoreId = ''.
                    args.AddParam(entry.Key.ToString(), "", entry.Value == null ? "" : entry.Value.ToString());
                }
            }
            if (extensionObject != null) args.AddExtensionObject(ExtensionNamespace, extensionObject);
            XmlDocument doc = new XmlDocument();
            // LoadXml throws XmlException for malformed data, before anything reaches the writer.
            doc.LoadXml(data);
            xslt.Transform(doc, args, writer);
        }
    }
}
