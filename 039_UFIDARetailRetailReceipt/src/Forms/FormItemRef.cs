/*
 * Hosts a single reference-lookup control that fills a borderless form. The constructor builds the
 * designer layout first, then sets the caption and tooltip from resource strings, then applies the
 * lookup settings. This order matters because the last two steps overwrite designer defaults, such
 * as FillControlOnTextLeave going from true to false.
 */
using System.Windows.Forms;
using System.Drawing;
using UFIDA.Retail.Components;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt.Forms
{
    public class FormItemRef : Form
    {
        private System.ComponentModel.IContainer components;
        private URefControl refItem;

        /// <summary>
        /// Read-only, so callers can read the control's selection but cannot replace the control.
        /// </summary>
        public URefControl RefItem
        {
            get { return refItem; }
        }

        public FormItemRef()
        {
            InitializeComponent();
            this.ApplyUIText();
            this.InitItemRef();
        }

        /// <summary>
        /// 初始化商品参照
        /// </summary>
        public void InitItemRef()
        {
            bool isRetailMultiSelect = SysPara.GetBoolean("IsRetailMultiSelect");
            this.refItem.FillControlOnTextLeave = false;

            this.refItem.FillControlOnTextLeave = false;
            this.refItem.Tag = "";
            this.refItem.TempalteID = "Ref_BarCodeForSale";
            // Limits lookup results to rows where fbitCanSale equals 1.
            this.refItem.ParentCondition = "(fbitCanSale=1)";
            // When the system parameter is true, this turns on multi-select with a visible
            // selected panel 150 high. Otherwise the designer values stay: single select, with the
            // panel hidden at 100.
            if (isRetailMultiSelect)
            {
                this.refItem.MultiSelect = 1;
                this.refItem.SelectedPanelVisible = true;
                this.refItem.SelectFormWidth = 640;
                this.refItem.SelectFormHeight = 480;
                this.refItem.SelectedPanelHeight = 150;
            }
        }

        private void ApplyUIText()
        {
            this.refItem.Caption = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormItemRef_refItem_Caption;
            this.refItem.ToolTips = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormItemRef_refItem_ToolTips;
        }

        #region 设计器生成代码

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器 修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.refItem = new UFIDA.Retail.Components.URefControl();
            this.SuspendLayout();
            // 
            // refItem
            // 
            this.refItem.AllowExclude = false;
            this.refItem.AllowNull = false;
            this.refItem.AlwaysShowSelForm = false;
            this.refItem.AutoCaptionWidth = false;
            this.refItem.AutoTrim = true;
            this.refItem.BackText = "";
            this.refItem.Caption = "商品";
            this.refItem.CaptionFont = new System.Drawing.Font("宋体", 10.5F);
            this.refItem.ClearTextWhenLeave = "true";
            this.refItem.ColSpan = 1;
            this.refItem.ControlValue = "";
            this.refItem.CustomDataGridDoubleClick = false;
            this.refItem.CustomSQL = null;
            this.refItem.CustomWhereCondition = null;
            this.refItem.Dock = System.Windows.Forms.DockStyle.Fill;
            this.refItem.EnableControl = "True";
            this.refItem.FillControlOnTextLeave = true;
            this.refItem.FocusOnFilter = false;
            this.refItem.Font = new System.Drawing.Font("宋体", 10.5F);
            this.refItem.Format = null;
            this.refItem.FormatType = null;
            this.refItem.IgnoreTextChange = false;
            this.refItem.InincludedSQL = "";
            this.refItem.InitControlValueSQL = null;
            this.refItem.IsExclude = false;
            this.refItem.IsGetNameByID = false;
            this.refItem.IsShowType = false;
            this.refItem.IsTouchPanelStyle = true;
            this.refItem.LMark = "";
            this.refItem.Location = new System.Drawing.Point(0, 0);
            this.refItem.MaxSelectCount = 2147483647;
            this.refItem.MultiSelect = 0;
            this.refItem.Name = "refItem";
            this.refItem.Operator = "";
            this.refItem.PageNumber = null;
            this.refItem.ParentCondition = "";
            this.refItem.ParserParentCondition = "";
            this.refItem.QueryValue = "{##}{##}";
            this.refItem.RefElementHeight = 60;
            this.refItem.RefElementWidth = 80;
            this.refItem.RefID = "";
            this.refItem.RefName = "";
            this.refItem.RefNo = "";
            this.refItem.ResultXMl = "";
            this.refItem.RMark = "";
            this.refItem.SelectedDataSet = null;
            this.refItem.SelectedPanelHeight = 100;
            this.refItem.SelectedPanelVisible = false;
            this.refItem.SelectForm = null;
            this.refItem.SelectFormHeight = 480;
            this.refItem.SelectFormWidth = 640;
            this.refItem.ShowBtnClear = true;
            this.refItem.ShowFilterCondition = true;
            this.refItem.Size = new System.Drawing.Size(526, 33);
            this.refItem.TabIndex = 0;
            this.refItem.TempalteID = "";
            this.refItem.TextMaxLen = "256";
            this.refItem.ToolTips = "商品";
            this.refItem.TypeTemplateID = "";
            this.refItem.UseTextValue = false;
            // 
            // FormItemRef
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(526, 26);
            this.Controls.Add(this.refItem);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FormItemRef";
            this.Text = "FormItemRef";
            this.ResumeLayout(false);

        }

        #endregion
    }
}
