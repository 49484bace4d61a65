/*
 * Modal dialog for choosing one presell business type from a three-node tree; the selected node's
 * Tag becomes PresellCommand. Loading selects the first node, and each selection repaints that
 * node in inverted colours. OK, Enter or a double-click ends with DialogResult.OK, while Escape
 * closes without setting it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
	//预定界面中分流界面
	public partial class frmPresellCommand : Form
	{
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.GroupBox groupBox1;
		private TreeView tvPresell;
		private Button btnCancel;
		private Button btnOK;
		private GroupBox groupBox2;

		public frmPresellCommand()
		{
			InitializeComponent();
            ApplyUIText();
		}

		//业务类型
		public int PresellCommand
		{
			get
			{
				// Needs a selected node, which frmPresellCommand_Load provides. The designer tags
				// the nodes "3", "4" and "5".
				return UFIDA.Retail.Common.Tools.GetIntColumnValue(tvPresell.SelectedNode.Tag);
			}
		}

		private void frmPresellCommand_Load(object sender, EventArgs e)
		{
			tvPresell.SelectedNode = tvPresell.Nodes[0];			
			tvPresell.Select();
			tvPresell.Focus();
		} 

		private void btnOK_Click(object sender, EventArgs e)
		{
			DialogResult = DialogResult.OK;
		}

		private void tvPresell_AfterSelect(object sender, TreeViewEventArgs e)
		{
			// Resets every node first so that only the newly selected one shows white on black.
			for (int i=0;i<tvPresell.Nodes.Count;i++)
			{
				tvPresell.Nodes[i].BackColor = Color.White;
				tvPresell.Nodes[i].ForeColor = Color.Black;
			}
			tvPresell.SelectedNode.BackColor = Color.Black;
			tvPresell.SelectedNode.ForeColor = Color.White;
		}

		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			// Keys are matched by enum name, so a key pressed with a modifier gives a longer
			// string and is not handled here. The base handler runs in every case.
			string strKeyData = keyData.ToString();
			switch (strKeyData)
			{
				case "Return":
					DialogResult = DialogResult.OK;
					Close();
					break;
				case "Escape":
					Close();
					break;
			}

			return base.ProcessCmdKey(ref msg, keyData);
		}

		private void tvPresell_DoubleClick(object sender, EventArgs e)
		{
			DialogResult = DialogResult.OK;
			Close();
		}
        private void ApplyUIText()
        {
            // Runs after InitializeComponent so that the resource texts replace the designer's
            // captions.
            this.btnCancel.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellCommand_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellCommand_btnOK_Text;  
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmPresellCommand_Text;
	}
	}
}
