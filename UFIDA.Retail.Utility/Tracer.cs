/*
 * Appends trace messages to a UTF-8 text file, using the traceFilePath setting or a fixed default
 * path. When tracing is off, both methods return at once. Both methods take a shared type lock,
 * open the file for append, write, close it, and swallow any I/O error.
 */
using System;
using System.Text;
using System.IO;
using System.Configuration;

namespace UFIDA.Retail.Utility
{
    public class Tracer
    {
        private static readonly string defaultTraceFilePath = @"c:\trace.txt";
        /// <summary>
        /// Read once when the class initialises; a missing setting converts to false, so tracing
        /// stays off unless configured.
        /// </summary>
        private static readonly bool traceEnabled = System.Convert.ToBoolean(ConfigurationManager.AppSettings["traceEnabled"]);

        //记录错误日志文件存储位置 
        private static string TraceFilePath
        {
            get
            {
                string traceFilePath = ConfigurationManager.AppSettings["traceFilePath"];
                // Only a missing key falls back to the default; an empty value is returned as is.
                if (traceFilePath == null)
                {
                    traceFilePath = defaultTraceFilePath;
                }
                return traceFilePath;
            }
        }

        /// <summary>
        /// 记录跟踪信息
        /// </summary>
        /// <param name="message"></param>
        public static void WriteLine(string message)
        {
            if (!traceEnabled)
            {
                return;
            }

            lock (typeof(Tracer)) //此Type锁定是静态方法要用到的对象锁。
            {
                StreamWriter logFile = null;
                try
                {
                    // Creates the parent folder first so the writer can open a file in a new
                    // directory.
                    string dirName = Path.GetDirectoryName(TraceFilePath);
                    if (!Directory.Exists(dirName))
                    {
                        Directory.CreateDirectory(dirName);
                    }
                    logFile = new StreamWriter(TraceFilePath, true, Encoding.UTF8);
                    // Each entry is a bracketed local timestamp line followed by the message line.
                    logFile.WriteLine("[" + DateTime.Now.ToString() + "]");
                    logFile.WriteLine(message);
                }
                catch
                {
                }
                finally
                {
                    if (logFile != null)
                    {
                        logFile.Close();
                    }
                }
            }
        }

        /// <summary>
        /// 记录跟踪信息
        /// </summary>
        /// <param name="message"></param>
        public static void Write(string message)
        {
            if (!traceEnabled)
            {
                return;
            }

            lock (typeof(Tracer)) //此Type锁定是静态方法要用到的对象锁。
            {
                StreamWriter logFile = null;
                try
                {
                    // Unlike WriteLine, this creates no folder and adds no timestamp or newline,
                    // so text from successive calls runs together.
                    logFile = new StreamWriter(TraceFilePath, true, Encoding.UTF8);
                    logFile.Write(message);
                }
                catch
                {
                }
                finally
                {
                    if (logFile != null)
                    {
                        logFile.Close();
                    }
                }
            }
        }        
    }
}
