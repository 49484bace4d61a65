/*
 * Formatter that treats each formatted argument as a resource key and puts in the text that
 * DatabaseResourceHelper returns for it.
 */
using System;
using UFIDA.Retail.DBResource;

namespace UFIDA.Retail.Components
{
    ///<summary><![CDATA[
    /// Class StringFormatterWithMultiLanguage.
    /// Formatter for multi language.
    ///]]></summary>
    internal class StringFormatterWithMultiLanguage : System.ICustomFormatter, System.IFormatProvider
    {
        #region IFormatProvider Members

        /// <summary>
        /// Returns itself only when asked for ICustomFormatter. String.Format then sends every
        /// placeholder through Format.
        /// </summary>
        public object GetFormat(Type format)
        {
            if (format == typeof(System.ICustomFormatter))
            {
                return this;
            }
            return null;
        }
        #endregion
        #region ICustomFormatter Members

        /// <summary>
        /// The format string and provider are ignored. A null argument throws on ToString.
        /// </summary>
        public string Format(string format, object arg, IFormatProvider provider)
        {
            return DatabaseResourceHelper.GetString(arg.ToString());
        }

        #endregion
    }
}
