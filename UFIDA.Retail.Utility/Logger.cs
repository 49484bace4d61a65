/*
 * Appends messages to a text log file when the logEnabled app setting is true, and a lock on the
 * Logger type serializes the writes. WriteLine makes sure the log directory exists and puts the
 * current time on its own line before the message. Write appends the raw text without either step.
 * Any I/O error is swallowed so that logging does not interrupt the caller.
 */
namespace UFIDA.Retail.Utility { 
    using System;
    using System.Configuration;
    using System.IO;
    using System.Text;

    public class Logger { 

        #region Constants and Fields

        private static readonly string defaultLogFilePath = @"c:\log.txt";

        /// <summary>
        /// Read once, when the type initializes. Convert.ToBoolean turns a missing setting into
        /// false, so logging stays off unless it is configured, and a value that is not a boolean
        /// makes type initialization throw.
        /// </summary>
        private static readonly bool logEnabled = Convert.ToBoolean(ConfigurationSettings.AppSettings["logEnabled"]);

        #endregion

        #region Properties

        /// <summary>
        /// Looked up on each access; when the LogFilePath setting is absent, the default path is
        /// used.
        /// </summary>
        public static string LogFilePath { 
            get { 
                string logFilePath = ConfigurationSettings.AppSettings["LogFilePath"];
                if (logFilePath == null) { 
                    logFilePath = defaultLogFilePath;
                }

                return logFilePath;
            }
        }

        #endregion

        #region Methods

        public static void WriteLine(string message) { 

            if (logEnabled == false) { 
                return;
            }

            lock (typeof(Logger)) { 
                StreamWriter sw = null;
                try { 

                    string logDirectory = Path.GetDirectoryName(LogFilePath);
                    if (!Directory.Exists(logDirectory)) { 
                    Directory.CreateDirectory(logDirectory);
                    }
                    // The file is opened in append mode and closed in finally after each message,
                    // so it is not held open between calls.
                    sw = new StreamWriter(LogFilePath, true, Encoding.UTF8);
                    sw.WriteLine("[" + DateTime.Now + "]");
                    sw.WriteLine(message);
                } catch { 
                    /*遇到日志问题不能影响程序运行*/
                } finally { 
                    if (sw != null) { 
                        sw.Close();
                    }
                }
            }
        }

        public static void Write(string message) { 

            if (logEnabled == false) { 
                return;
            }

            lock (typeof(Logger)) { 
                StreamWriter sw = null;
                try { 
                    sw = new StreamWriter(LogFilePath, true, Encoding.UTF8);
                    sw.Write(message);
                } catch { 
                    /*遇到日志问题不能影响程序运行*/
                } finally { 
                    if (sw != null) { 
                        sw.Close();
                    }
                }
            }
        }

        #endregion
    }
}
