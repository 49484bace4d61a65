/*
 * A property-grid editor for the whole data-source list. It shows a modal data-source selection
 * form on the grid's ReportMainDataSource and returns the incoming value unchanged.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;

namespace UFIDA.Retail.PosPrint.DataSource
{
    /// <summary>
    /// 属性窗口中编辑所有数据源的集合：打开数据源选择窗体，集合在窗体中就地修改
    /// </summary>
    public class ReportDataSourceEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            using (SelectDataSourceForPropertyGridForm form = new SelectDataSourceForPropertyGridForm())
            {
                // When there is no context, or the instance is not a ReportMainDataSource, the
                // form gets null.
                form.MainDataSource = context == null ? null : context.Instance as ReportMainDataSource;
                form.ShowDialog();
            }
            // The same reference is returned, because the form changes the collection in place
            // rather than producing a new one.
            return value;
        }
    }
}
