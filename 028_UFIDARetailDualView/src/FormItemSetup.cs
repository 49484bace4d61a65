/*
 * Dialog that edits a configuration object in a PropertyGrid. The grid is given a deep copy of the
 * object, not the object itself. On OK the edited copy becomes ItemSetup. On Cancel, or after no
 * OK at all, ItemSetup still returns the object that was assigned.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;

namespace UFIDA.Retail.DualView
{
    /// <summary>
    /// 播放区域的设置窗口：在属性表中编辑配置的副本，确定后 ItemSetup 为修改后的配置，取消则仍为原配置。
    /// </summary>
    public class FormItemSetup : Form
    {
        private PropertyGrid propertyGrid;
        private Button btnOk;
        private Button btnCancel;
        private object itemSetup;

        public FormItemSetup()
        {
            InitializeComponent();
            Text = UFIDA_Retail_DualView.RES_STR_CONTROL_FormItemSetup_Text;
        }

        /// <summary>
        /// 要编辑的配置
        /// </summary>
        public object ItemSetup
        {
            get { return itemSetup; }
            set
            {
                itemSetup = value;
                propertyGrid.SelectedObject = value == null ? null : Copy(value);
            }
        }

        /// <summary>
        /// The copy round-trips through a memory stream, so the value's type and everything it
        /// references must be serializable, or Serialize throws.
        /// </summary>
        private static object Copy(object value)
        {
            using (MemoryStream stream = new MemoryStream())
            {
                BinaryFormatter formatter = new BinaryFormatter();
                formatter.Serialize(stream, value);
                stream.Position = 0;
                return formatter.Deserialize(stream);
            }
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            // Keeps the edited copy itself, so the object first assigned to ItemSetup is never
            // modified.
            itemSetup = propertyGrid.SelectedObject;
            DialogResult = DialogResult.OK;
        }

        private void InitializeComponent()
        {
            this.propertyGrid = new PropertyGrid();
            this.btnOk = new Button();
            this.btnCancel = new Button();
            this.SuspendLayout();
            // 
            // propertyGrid
            // 
            this.propertyGrid.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.propertyGrid.Location = new Point(6, 6);
            this.propertyGrid.Name = "propertyGrid";
            this.propertyGrid.Size = new Size(308, 330);
            this.propertyGrid.TabIndex = 0;
            this.propertyGrid.ToolbarVisible = false;
            // 
            // btnOk
            // 
            this.btnOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnOk.Location = new Point(148, 344);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new Size(80, 28);
            this.btnOk.TabIndex = 1;
            this.btnOk.Text = "确定(&O)";
            this.btnOk.Click += new EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(234, 344);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(80, 28);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消(&C)";
            // 
            // FormItemSetup
            // 
            this.AcceptButton = this.btnOk;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(320, 380);
            this.Controls.Add(this.propertyGrid);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.SizableToolWindow;
            this.Name = "FormItemSetup";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.Manual;
            this.ResumeLayout(false);
        }
    }
}
