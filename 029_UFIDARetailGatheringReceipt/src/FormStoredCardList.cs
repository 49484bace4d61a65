/*
 * Dialog that shows a member's stored-value cards in a read-only, single-selection grid and
 * reports the chosen row. OK, or double-clicking a data row, stores the current row's index in
 * iSelectedIndex and closes with OK; cancelling leaves it at -1.
 */
using System;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.GatheringReceipt
{
    /// <summary>
    /// 一位会员名下有多张储值卡时，列出这些卡供充值时选择；确定后 iSelectedIndex 是所选卡在表中的行号
    /// </summary>
    public class FormStoredCardList : UFormBase
    {
        private System.ComponentModel.IContainer components = null;
        private DataGridView dgCards;

        /// <summary>所选卡在卡表中的行号</summary>
        public int iSelectedIndex = -1;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.dgCards = new System.Windows.Forms.DataGridView();
            ((System.ComponentModel.ISupportInitialize)(this.dgCards)).BeginInit();
            this.MainPanel.SuspendLayout();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // MainPanel
            // 
            this.MainPanel.Controls.Add(this.dgCards);
            this.MainPanel.Size = new System.Drawing.Size(548, 260);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(494, 0);
            // 
            // btnCancel
            // 
            this.btnCancel.Text = "取消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Text = "确定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Location = new System.Drawing.Point(0, 288);
            this.BottomPanel.Size = new System.Drawing.Size(556, 57);
            // 
            // dgCards
            // 
            this.dgCards.AllowUserToAddRows = false;
            this.dgCards.AllowUserToDeleteRows = false;
            this.dgCards.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgCards.BackgroundColor = System.Drawing.Color.White;
            this.dgCards.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgCards.MultiSelect = false;
            this.dgCards.Name = "dgCards";
            this.dgCards.ReadOnly = true;
            this.dgCards.RowHeadersVisible = false;
            this.dgCards.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgCards.TabIndex = 0;
            this.dgCards.CellDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgCards_CellDoubleClick);
            // 
            // FormStoredCardList
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(556, 345);
            this.Name = "FormStoredCardList";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "选择储值卡";
            ((System.ComponentModel.ISupportInitialize)(this.dgCards)).EndInit();
            this.MainPanel.ResumeLayout(false);
            this.BottomPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        public FormStoredCardList(DataTable dtCard)
        {
            this.InitializeComponent();
            // Columns are generated from the bound table, so they follow whatever columns the
            // caller passes in.
            this.dgCards.DataSource = dtCard;
        }

        private void dgCards_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            // Double-clicks on the header have RowIndex -1 and are ignored.
            if (e.RowIndex >= 0)
            {
                this.btnOK_Click(sender, e);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // With no current row, for example on an empty table, OK does nothing and the dialog
            // stays open.
            if (this.dgCards.CurrentRow == null)
            {
                return;
            }
            this.iSelectedIndex = this.dgCards.CurrentRow.Index;
            this.DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
        }
    }
}
