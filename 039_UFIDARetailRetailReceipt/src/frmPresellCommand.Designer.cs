using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Components;
using UFIDA.Retail.Utility; 
 
namespace UFIDA.Retail.RetailReceipt
{
	partial class frmPresellCommand
	{
		/// <summary>
		/// 清理所有正在使用的资源。
		/// </summary>
		/// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows 窗体设计器生成的代码

		/// <summary>
		/// 设计器支持所需的方法 - 不要
		/// 使用代码编辑器修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			System.Windows.Forms.TreeNode treeNode1 = new System.Windows.Forms.TreeNode();
			System.Windows.Forms.TreeNode treeNode2 = new System.Windows.Forms.TreeNode();
			System.Windows.Forms.TreeNode treeNode3 = new System.Windows.Forms.TreeNode();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPresellCommand));
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.tvPresell = new System.Windows.Forms.TreeView();
			this.btnCancel = new System.Windows.Forms.Button();
			this.btnOK = new System.Windows.Forms.Button();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.groupBox2.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			this.groupBox1.Location = new System.Drawing.Point(-3, 116);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(369, 5);
			this.groupBox1.TabIndex = 5;
			this.groupBox1.TabStop = false;
			// 
			// tvPresell
			// 
			this.tvPresell.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
						| System.Windows.Forms.AnchorStyles.Left)
						| System.Windows.Forms.AnchorStyles.Right)));
			this.tvPresell.Font = new System.Drawing.Font("宋体", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
			this.tvPresell.Location = new System.Drawing.Point(7, 12);
			this.tvPresell.Name = "tvPresell";
			treeNode1.Name = "";
			treeNode1.Tag = "3";
			treeNode1.Text = "";
			treeNode2.Name = "节点1";
			treeNode2.Tag = "4";
			treeNode2.Text = "";
			treeNode3.Name = "节点2";
			treeNode3.Tag = "5";
			treeNode3.Text = "";
			this.tvPresell.Nodes.AddRange(new System.Windows.Forms.TreeNode[] {
            treeNode1,
            treeNode2,
            treeNode3});
			this.tvPresell.ShowLines = false;
			this.tvPresell.ShowPlusMinus = false;
			this.tvPresell.ShowRootLines = false;
			this.tvPresell.Size = new System.Drawing.Size(259, 90);
			this.tvPresell.TabIndex = 1;
			this.tvPresell.DoubleClick += new System.EventHandler(this.tvPresell_DoubleClick);
			this.tvPresell.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvPresell_AfterSelect);
			// 
			// btnCancel
			// 
			this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
			this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnCancel.Location = new System.Drawing.Point(188, 127);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(80, 28);
			this.btnCancel.TabIndex = 8;
			this.btnCancel.Text = "取消(&C)";
			this.btnCancel.TextAlign = System.Drawing.ContentAlignment.BottomRight;
			// 
			// btnOK
			// 
			this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
			this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnOK.Location = new System.Drawing.Point(97, 127);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(80, 28);
			this.btnOK.TabIndex = 2;
			this.btnOK.Text = "确认(&O)";
			this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomRight;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// groupBox2
			// 
			this.groupBox2.Controls.Add(this.tvPresell);
			this.groupBox2.Dock = System.Windows.Forms.DockStyle.Top;
			this.groupBox2.Location = new System.Drawing.Point(0, 0);
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.Size = new System.Drawing.Size(275, 108);
			this.groupBox2.TabIndex = 9;
			this.groupBox2.TabStop = false;
			// 
			// frmPresellCommand
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(275, 167);
			this.Controls.Add(this.groupBox2);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.groupBox1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmPresellCommand";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "请选择预订业务";
			this.Load += new System.EventHandler(this.frmPresellCommand_Load);
			this.groupBox2.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		#endregion
	}
}
