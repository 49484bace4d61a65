/*
 * Keeps one process-wide registry that maps string keys to open Windows Forms, so code can
 * register, look up and drop a form by key.
 */
using System.Collections;
using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
    public class FormCollections
    {
        public static System.Collections.Hashtable HashFormNames = new Hashtable();
        public static void AddForm(string key, Form dest)
        {
            // Hashtable.Add throws when the key is already present or is null, so callers must
            // remove an old entry before re-adding a key.
            HashFormNames.Add(key, dest);
        }

        public static Form GetForm(string key)
        {
            if (NoExisitForm(key))
            {
                return (Form)HashFormNames[key];
            }
            return null;
        }

        /// <summary>
        /// Returns true when the key maps to a non-null form; a missing key reads as null, so it
        /// gives false.
        /// </summary>
        public static bool NoExisitForm(string key)
        {
            if (HashFormNames[key] != null)
            {
                return true;
            }
            return false;
        }

        public static void RemoveForm(string key)
        {
            // Removing a key that is absent does nothing.
            HashFormNames.Remove(key);
        }
    }
}
