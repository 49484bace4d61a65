using System.Data;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Common;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 参照选择窗体：参照控件（RefControl）和零售单打开的选择对话框，即 UFormSelect，
    /// 另有参照控件传入的选项：附加条件、最多选择数、排除选择。
    /// </summary>
    public class frmSelect : UFormSelect
    {
        private string customWhereCondition = string.Empty;
        private int maxSelectCount = int.MaxValue;

        public frmSelect()
        {
        }

        /// <summary>
        /// 按传入的参照参数打开并显示选择对话框
        /// </summary>
        public frmSelect(XmlDocument document)
            : base(document)
        {
        }

        /// <summary>
        /// 双击网格行时由调用者处理（CustomDataGridDoubleClick 为真时）
        /// </summary>
        public event CustomEventHandler DataGridDoubleClicked;

        public bool CustomDataGridDoubleClick { get; set; }

        /// <summary>
        /// 是否允许排除选择，以及当前是否为排除选择（选中的为要排除的）
        /// </summary>
        public bool AllowExclude { get; set; }

        public bool IsExclude { get; set; }

        public bool SelectedPanelVisible { get; set; }

        public int SelectedPanelHeight { get; set; }

        public int PageNumber { get; set; }

        /// <summary>
        /// 类别树参照
        /// </summary>
        public bool IsShowType { get; set; }

        public string TypeTemplateID { get; set; }

        /// <summary>
        /// 附加在父条件上的查询条件
        /// </summary>
        public string CustomWhereCondition
        {
            get { return customWhereCondition; }
            set { customWhereCondition = value ?? string.Empty; }
        }

        /// <summary>
        /// 多选时最多可选的行数
        /// </summary>
        public int MaxSelectCount
        {
            get { return maxSelectCount; }
            set { maxSelectCount = value <= 0 ? int.MaxValue : value; }
        }

        /// <summary>
        /// 查询并显示对话框；多选超过最多可选行数时提示并作为取消
        /// </summary>
        public new void Init()
        {
            if (customWhereCondition.Trim().Length > 0)
            {
                this.ParentCondition = string.IsNullOrEmpty(this.ParentCondition) ? customWhereCondition : "(" + this.ParentCondition + ") AND (" + customWhereCondition + ")";
            }
            base.Init();
            DataSet selected = this.SelectedDataSet;
            if (this.DialogResult == DialogResult.OK && this.MultiSelect && selected != null && selected.Tables.Count > 0
                && selected.Tables[0].Rows.Count > maxSelectCount)
            {
                RetailMessageBox.ShowWarning(string.Format("最多只能选择{0}条记录！", maxSelectCount));
                this.DialogResult = DialogResult.Cancel;
            }
        }
    }
}
