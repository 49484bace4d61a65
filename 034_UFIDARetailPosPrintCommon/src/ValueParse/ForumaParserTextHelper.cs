/*
 * Holds a single shared name–value store. GetInstance must be called before any member is used,
 * because it creates both the object and the static collection. SetNameValue adds a name or
 * replaces its value. GetValue returns null for an unknown name. The remove and update methods do
 * nothing for an unknown name. NameValueCollection matches names without regard to case by
 * default.
 */
using System.Collections.Generic;
using System.Collections.Specialized;

namespace UFIDA.Retail.PosPrint.Common.ValueParse
{
    public class ForumaParserTextHelper
    {
        #region Singleton
        private static ForumaParserTextHelper helper;
        private static NameValueCollection nvc;
        #endregion
        private ForumaParserTextHelper() { }
        

        public static ForumaParserTextHelper GetInstance()
        {
            if (helper == null)
                helper = new ForumaParserTextHelper();

            if (nvc == null)
            {
                nvc = new NameValueCollection();
            }
            return helper;
        }

        public void SetNameValue(string name, string value)
        {
            // A name stored with a null value counts as absent, so Set is used for it as well.
            if (nvc[name] == null)
            {
                nvc.Set(name, value);
            }
            else
            {
                UpdateValue(name,value);
            }
        }
        public string GetValue(string name)
        {
            if (nvc.Get(name) != null)
            {
                return nvc[name];
            }
            return null;
        }
        public void RemoveNameValue(string name)
        {
            if (nvc.Get(name) != null)
            {
                nvc.Remove(name);
            }
        }
        public void UpdateValue(string name,string value)
        {
            if (nvc.Get(name) != null)
            {
                nvc[name] = value;
            }
        }
        
    }
}
