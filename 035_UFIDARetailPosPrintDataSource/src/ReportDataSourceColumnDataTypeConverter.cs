/*
 * Offers DbType member names as suggested string values for a column's data type in the property
 * grid, while still allowing free text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using UFIDA.Retail.PosPrint.Common;
using System.Data;

namespace UFIDA.Retail.PosPrint.DataSource
{
    public class ReportDataSourceColumnDataTypeConverter : StringConverter
    {
        public override System.ComponentModel.TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            List<string> list = new List<string>();
            // Walks every integer from AnsiString to DateTimeOffset. Numbers that have no DbType
            // member give a null name and are skipped, so gaps in the enum add nothing.
            for (int i = (int)DbType.AnsiString; i <= (int)DbType.DateTimeOffset; i++) {
                string name = Enum.GetName(typeof(DbType), i);
                if (name != null) {
                    list.Add(name);
                }
            }

            return new StandardValuesCollection(list);
           
        }
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return false;
        }

        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }
    }
}
