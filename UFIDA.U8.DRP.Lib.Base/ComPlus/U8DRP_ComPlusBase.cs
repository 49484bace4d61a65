using System;
using System.Diagnostics;
using System.EnterpriseServices;
using Microsoft.VisualBasic;

namespace UFIDA.U8.DRP.Lib.Base.ComPlus
{
    /// <summary>
    /// Base class of the back-office COM+ components: error logging and the value conversions they
    /// share.
    /// </summary>
    public abstract class U8DRP_ComPlusBase : ServicedComponent
    {
        /// <summary>Writes an error of the component to the application's trace listeners.</summary>
        protected void LogError(string source, string message)
        {
            Trace.WriteLine(message, source);
        }

        /// <summary>Logs the error in the VB Err object, naming the module and procedure it came from.</summary>
        public static void RaiseError(string moduleName, string procedureName)
        {
            Trace.WriteLine(Information.Err().Description, "[" + moduleName + "].[" + procedureName + "]");
        }

        /// <summary>A whole number for a value that may be Null, empty or not numeric; those give 0.</summary>
        protected long NullToLong(object value)
        {
            if (value == null || value is DBNull) return 0;
            string text = Convert.ToString(value).Trim();
            double number;
            if (!double.TryParse(text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out number)) return 0;
            return (long)Math.Round(number);
        }
    }
}
