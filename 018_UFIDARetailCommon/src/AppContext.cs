using System.Collections;
using UFIDA.Retail.Interfaces;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// Process-wide context: the main window that the control panel registers, and named values
    /// that one screen leaves for another (query conditions, custom list data, start flags).
    /// </summary>
    public static class AppContext
    {
        private static readonly Hashtable data = Hashtable.Synchronized(new Hashtable());

        /// <summary>主窗口</summary>
        public static IMainWindow MainWindow { get; set; }

        public static object GetData(string name)
        {
            return data[name];
        }

        public static void SetData(string name, object value)
        {
            data[name] = value;
        }

        public static void RemoveData(string name)
        {
            data.Remove(name);
        }
    }
}
