namespace UFIDA.Retail.Common.Log
{
    public enum AppLogEntryType
    {
        Unknown = 0,
        Error,
        Warning,
        Information,
        SuccessAudit,
        FailureAudit
    }

    /// <summary>One row of the AppLog table.</summary>
    public class AppLogEntry
    {
        public string Message { get; set; }
        public AppLogEntryType Type { get; set; }
        public int Category { get; set; }
        public string RawData { get; set; }
    }
}
