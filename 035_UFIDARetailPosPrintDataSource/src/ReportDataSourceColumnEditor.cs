/*
 * A property-grid editor for a table's columns. It shows a modal column-selection form that works
 * on the table itself, then hands back the same value it received.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;

namespace UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 属性窗口中编辑数据表的列集合：打开数据列选择窗体，集合在窗体中就地修改
    /// </summary>
    public class ReportDataSourceColumnEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            using (SelectDataSourceColumnForPropertyGridForm form = new SelectDataSourceColumnForPropertyGridForm())
            {
                // The table is the grid's selected instance. Outside a property grid, or when the
                // instance is not a ReportDataSourceTable, the form gets null.
                form.DataSourcetables = context == null ? null : context.Instance as ReportDataSourceTable;
                form.ShowDialog();
            }
            // The unchanged reference goes back to the grid, because the form edits the table's
            // collection directly.
            return value;
        }
    }
}
