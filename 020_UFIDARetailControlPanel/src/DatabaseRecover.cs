namespace UFIDA.Retail.ControlPanel
{
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.IO;
    using UFIDA.Retail.Common;
    using UFIDA.Retail.Utility;

    /// <summary>
    /// Brings back the local store database when the server no longer has it: the database
    /// files of the installation (Database\{name}.mdf and its _Log.ldf) are attached again.
    /// </summary>
    public class DatabaseRecover
    {
        /// <summary>False when there are no files or the server does not take them.</summary>
        public bool AttachExistDatabase()
        {
            string databaseName = AppConfig.Instance.DatabaseName;
            string directory = Path.Combine(AppConfig.Instance.RootDirectory, ApplicationConstraints.DatabaseDirectory);
            string dataFile = Path.Combine(directory, databaseName + ".mdf");
            string logFile = Path.Combine(directory, databaseName + "_Log.ldf");
            if (!File.Exists(dataFile))
            {
                Logger.WriteLine("AttachExistDatabase: " + dataFile + " not found");
                return false;
            }
            try
            {
                string sql = File.Exists(logFile)
                    ? "EXEC sp_attach_db @dbname, @filename1, @filename2"
                    : "EXEC sp_attach_single_file_db @dbname, @filename1";
                SqlAccess.ExecuteNonQuery(AppConfig.Instance.GetMasterConnectionString(), CommandType.Text, sql,
                    new SqlParameter("@dbname", databaseName),
                    new SqlParameter("@filename1", dataFile),
                    new SqlParameter("@filename2", logFile));
                return true;
            }
            catch (Exception ex)
            {
                Logger.WriteLine("AttachExistDatabase: " + ex.Message);
                return false;
            }
        }
    }
}
