/*
 * Holds the state that value parsers read while data is filled, namely a connection string, the
 * template document that resolves data sources, and the row index that field lookups read for the
 * current row.
 */
using UFIDA.Retail.PosPrint.Interfaces;

namespace UFIDA.Retail.PosPrint.Common
{
    public class FillDataContext:IValueParseContext
    {
        private string connectionString;
        ITemplateDocument templateDocument;
        private int currentRowIndex;
        public string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value; }
        }
        public ITemplateDocument TemplateDocument
        {
            get { return templateDocument; }
            set { templateDocument = value; }
        }
        public int CurrentRowIndex
        {
            get { return currentRowIndex; }
            set { currentRowIndex = value; }
        }
    }
}
