/*
 * Appends messages to a text log file whose path comes from the "logFilePath" app setting, or a
 * default when that key is absent. Nothing is written unless "logEnabled" parses as true.
 * WriteLine writes a timestamp line and then the message, creating the directory if needed. Write
 * appends the raw text with no timestamp or line break. Both lock on the Logger type so calls in
 * one process don't interleave, and both open and close the file on every call.
 */
namespace UFIDA.Retail.PosPrint.Utility
{
    using System;
    using System.IO;
    using System.Configuration;
    using System.Text;

	public class Logger
	{
        public Logger()
        {

        }

        private static readonly string defaultLogFilePath = "c:\\log.txt";
        /// <summary>
        /// Evaluated on each access, so both methods see the same path rule.
        /// </summary>
        private static string LogFilePath
        {
            get 
            {                 
                return ConfigurationManager.AppSettings["logFilePath"] ?? defaultLogFilePath;
            }
        }
        /// <summary>
        /// Read once when the type initializes. A missing key gives Convert.ToBoolean(null), which
        /// is false, so logging stays off.
        /// </summary>
        private static readonly bool logEnabled = Convert.ToBoolean(ConfigurationManager.AppSettings["logEnabled"]);

		public static void WriteLine(string message)
        {
            if (!logEnabled)
            {
                return;
            }
            StreamWriter sw = null;
            lock (typeof(Logger))
            {
                try
                {
                    //如果目录不存在，则先创建目录
                    string dir = Path.GetDirectoryName(LogFilePath);
                    // GetDirectoryName gives an empty result for a bare file name, so creation is
                    // skipped and the file goes to the current directory.
                    if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
                    {
                        Directory.CreateDirectory(dir);
                    }

                    // Open and write failures are swallowed here. Errors from creating the
                    // directory are not caught and reach the caller.
                    try
                    {
                        //使用该方法，写入文件时，可能报异常，具体异常不明。
                        //所以try catch
                        sw = new StreamWriter(LogFilePath, true, Encoding.UTF8);
                        sw.WriteLine("[" + DateTime.Now.ToString() + "]");
                        sw.WriteLine(message);
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    if (sw != null)
                    {
                        sw.Close();
                    }
                }
            }
        }
        /// <summary>
        /// Unlike WriteLine, failures to open or write the file are not caught here and reach the
        /// caller.
        /// </summary>
        public static void Write(string message)
        {
            if (!logEnabled)
            {
                return;
            }
            lock (typeof(Logger))
            {
                StreamWriter sw = null;
                try
                {
                    sw = new StreamWriter(LogFilePath, true, Encoding.UTF8);
                    sw.Write(message);
                }
                finally
                {
                    if (sw != null)
                    {
                        sw.Close();
                    }
                }               
            }
        }
	}
}
