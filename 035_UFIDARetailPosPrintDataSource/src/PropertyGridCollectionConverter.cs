/*
 * Gives the property grid a drop-down of the child collection that belongs to the report object
 * being edited: the data sources of a main data source, the tables of a data source, or the
 * columns of a table.
 */
using System.ComponentModel;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public class PropertyGridCollectionConverter : CollectionConverter
    {
        public override System.ComponentModel.TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            object instance = context.Instance;
            // An instance that matches none of the three report types falls through to a
            // collection built from null.
            if (instance is ReportMainDataSource) {
                ReportMainDataSource tReportMainDataSource = (ReportMainDataSource)instance;
                return new StandardValuesCollection(tReportMainDataSource.DataSources);
            } else if (instance is ReportDataSource) {
                ReportDataSource tReportDataSource = (ReportDataSource)instance;
                return new StandardValuesCollection(tReportDataSource.Tables);
            } else if (instance is ReportDataSourceTable) {
                ReportDataSourceTable tReportDataSourceTable = (ReportDataSourceTable)instance;
                return new StandardValuesCollection(tReportDataSourceTable.Columns);
            } else {
                return new StandardValuesCollection(null);
            }
        }
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            // Returning false makes the list non-exclusive, so the grid also accepts values typed
            // in by hand.
            return false;
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }
    }
}
