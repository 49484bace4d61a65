/*
 * Records application log entries as rows in the AppLog database table. The shorter overloads fill
 * in defaults (Information type, category 0, null raw data) and all lead into
 * WriteEntry(AppLogEntry). That method adds the operator name from SysPara, a text label for the
 * entry type and the server time from GETDATE(). It then runs the insert through SQLServerAgent. A
 * failed insert is written to Logger and is not thrown to the caller.
 */
using System;
using System.Data;

using UFIDA.Retail.Utility;
using UFIDA.Retail.Common.Log;

namespace UFIDA.Retail.Common.Log
{
	public class AppLog
	{
		public static void WriteEntry(string message, AppLogEntryType type, int category, string rawData)
		{
			AppLogEntry entry = new AppLogEntry();
			entry.Message = message;
			entry.Type = type;
			entry.Category = category;
			entry.RawData = rawData;
			WriteEntry(entry);
		}

		public static void WriteEntry(string message)
		{
			WriteEntry(message, AppLogEntryType.Information);
		}

		public static void WriteEntry(string message, AppLogEntryType type)
		{
			WriteEntry(message, type, 0);
		}

		public static void WriteEntry(string message, AppLogEntryType type, int category)
		{
			WriteEntry(message, type, category, null);
		}

		public static void WriteEntry(AppLogEntry entry)
		{
			string operatorName = SysPara.GetString("OperatorName");
			string eventLogEntryTypeString = GetAppLogEntryTypeString(entry.Type);
			string connectionString = AppConfig.Instance.GetConnectionString();

			string sqlCmd = "INSERT INTO AppLog (fchrMessage, fchrType, fintCategoryID, fchrRawData, fchrUser, fdtmTime) VALUES ('{0}', '{1}', {2}, '{3}', '{4}', GETDATE())";
			// Doubling quotes keeps a message such as "it's" inside its literal. A null message or
			// raw data formats as empty text, so it is stored as ''. The category is numeric and
			// is inserted unquoted.
			string commandText = string.Format(sqlCmd, EscapeSqlText(entry.Message), EscapeSqlText(eventLogEntryTypeString), entry.Category,
				EscapeSqlText(entry.RawData), EscapeSqlText(operatorName));
			SQLServerAgent agent = new SQLServerAgent();
			try
			{
				agent.ExecuteNonQuery(connectionString, commandText);
			}
			catch (System.Exception e)
			{
				// Logging must never break the caller, so the failure is only reported.
				Logger.WriteLine(e.Message);
			}
		}

		private static string EscapeSqlText(string value)
		{
			return value == null ? null : value.Replace("'", "''");
		}

		/// <summary>
		/// Any type not listed, such as Unknown, falls to the default label.
		/// </summary>
		private static string GetAppLogEntryTypeString(AppLogEntryType type)
		{
			switch (type)
			{
				case AppLogEntryType.Error:
					return "错误";
				case AppLogEntryType.FailureAudit:
					return "失败";
				case AppLogEntryType.Information:
					return "消息";
				case AppLogEntryType.SuccessAudit:
					return "成功";
				case AppLogEntryType.Warning:
					return "警告";
				default:
					return "未知";
			}
		}

		/// <summary>
		/// Reverses the label mapping above; any unmatched text yields AppLogEntryType.Unknown.
		/// </summary>
		private static AppLogEntryType GetAppLogEntryTypeString(string typeString)
		{
			switch (typeString)
			{
				case "错误":
					return AppLogEntryType.Error;
				case "失败":
					return AppLogEntryType.FailureAudit;
				case "消息":
					return AppLogEntryType.Information;
				case "成功":
					return AppLogEntryType.SuccessAudit;
				case "警告":
					return AppLogEntryType.Warning;
				default:
					return AppLogEntryType.Unknown;
			}
		}

	}
}
