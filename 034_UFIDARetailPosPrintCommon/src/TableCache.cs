/*
 * Keeps a process-wide cache of DataTables keyed by string in one static Hashtable shared by all
 * callers until Reset clears it.
 */
using System;
using System.Collections;
using System.Linq;
using System.Data;

namespace UFIDA.Retail.PosPrint.Common
{
    public class TableCache
    {
        private static Hashtable htTable = new Hashtable();

        public static void Reset()
        {
            htTable.Clear();
        }

        public static void Add(string key, DataTable table)
        {
            // A duplicate key is ignored, and the first table stored under that key stays.
            if (!htTable.Contains(key))
            {
                htTable.Add(key, table);
            }
        }
        public static bool Contains(string key)
        {
            return htTable.Contains(key);
        }

        public static DataTable GetTable(string key)
        {
            // Returns null both for a missing key and for a stored value that is not a DataTable.
            return htTable[key] as DataTable;
        }
    }
}
