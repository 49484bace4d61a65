/*
 * Builds the row control's visuals: InitializeComponent creates the context menu and the padded,
 * docked FlowLayoutPanel that hosts child design objects, and wires the mouse, drag, focus and
 * removal events of both panel and control to the handlers in the other part of this class. The
 * constructor then applies resource captions, sets the row color and hooks the row-number painter.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.PosPrint.Interfaces;
using UFIDA.Retail.PosPrint.Common;
using UFIDA.Retail.PosPrint.Utility;
using UFIDA.Retail.PosPrint.Common.Layout;
using System.Drawing.Drawing2D;
using UFIDA.Retail.PosPrint.Design.Components;
using UFIDA.Retail.PosPrint.Common.ValueParse;

namespace UFIDA.Retail.PosPrint.Design.DesignObjects
{
    public partial class RowDesignObject : UserControl, IDesignObject
    {
        public RowDesignObject()
        {
            InitializeComponent();
            ApplyUIText();
            panelContent.BackColor = ApplicationConstants.RowBackColor;
            panelContent.Paint += new PaintEventHandler(panelContent_Paint);
            // Exposes the content panel publicly under a second name; GetRowChildControlsWidth
            // reads it through this field.
            rowPanel = panelContent;

        }
        public Panel rowPanel;
        private ContextMenuStrip contextMenuStripRow;
        private ToolStripMenuItem addToolStripMenuItem;
        private ToolStripMenuItem addLineToolStripMenuItem;
        private ToolStripMenuItem moveUpToolStripMenuItem;
        private ToolStripMenuItem moveDownToolStripMenuItem;
        private ToolStripMenuItem showPropertyToolStripMenuItem;
        private ToolStripSeparator toolStripSeparator3;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripMenuItem deleteToolStripMenuItem;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripMenuItem moveTopToolStripMenuItem;
        private ToolStripMenuItem moveBottomToolStripMenuItem;
        private IContainer components;
        private FlowLayoutPanel panelContent;
        private ToolStripMenuItem addTextToolStripMenuItem;
        private ToolStripMenuItem addImageToolStripMenuItem;
        private ToolStripMenuItem addBarCodeToolStripMenuItem;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The panel's left padding of 30 reserves the gutter where the row number is painted.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.contextMenuStripRow = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.addToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.addTextToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.addImageToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.addLineToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator3 = new System.Windows.Forms.ToolStripSeparator();
            this.moveTopToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveUpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveDownToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.moveBottomToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.deleteToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.showPropertyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.panelContent = new System.Windows.Forms.FlowLayoutPanel();
            this.addBarCodeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuStripRow.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuStripRow
            // 
            this.contextMenuStripRow.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.addToolStripMenuItem,
            this.toolStripSeparator3,
            this.moveTopToolStripMenuItem,
            this.moveUpToolStripMenuItem,
            this.moveDownToolStripMenuItem,
            this.moveBottomToolStripMenuItem,
            this.toolStripSeparator1,
            this.deleteToolStripMenuItem,
            this.toolStripSeparator2,
            this.showPropertyToolStripMenuItem});
            this.contextMenuStripRow.Name = "contextMenuStripRow";
            this.contextMenuStripRow.Size = new System.Drawing.Size(113, 176);
            // 
            // addToolStripMenuItem
            // 
            this.addToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.addTextToolStripMenuItem,
            this.addImageToolStripMenuItem,
            this.addLineToolStripMenuItem,
            this.addBarCodeToolStripMenuItem});
            this.addToolStripMenuItem.Name = "addToolStripMenuItem";
            this.addToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.addToolStripMenuItem.Text = "添加(&A)";
            // 
            // addTextToolStripMenuItem
            // 
            this.addTextToolStripMenuItem.Name = "addTextToolStripMenuItem";
            this.addTextToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.addTextToolStripMenuItem.Text = "文本(&T)";
            this.addTextToolStripMenuItem.Click += new System.EventHandler(this.addTextToolStripMenuItem_Click);
            // 
            // addImageToolStripMenuItem
            // 
            this.addImageToolStripMenuItem.Name = "addImageToolStripMenuItem";
            this.addImageToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.addImageToolStripMenuItem.Text = "图(&G)";
            this.addImageToolStripMenuItem.Click += new System.EventHandler(this.addImageToolStripMenuItem_Click);
            // 
            // addLineToolStripMenuItem
            // 
            this.addLineToolStripMenuItem.Name = "addLineToolStripMenuItem";
            this.addLineToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.addLineToolStripMenuItem.Text = "线条(&L)";
            this.addLineToolStripMenuItem.Click += new System.EventHandler(this.addLineToolStripMenuItem_Click);
            // 
            // addBarCodeToolStripMenuItem
            // 
            this.addBarCodeToolStripMenuItem.Name = "addBarCodeToolStripMenuItem";
            this.addBarCodeToolStripMenuItem.Size = new System.Drawing.Size(124, 22);
            this.addBarCodeToolStripMenuItem.Text = "条形码(&B)";
            this.addBarCodeToolStripMenuItem.Click += new System.EventHandler(this.addBarCodeToolStripMenuItem_Click);
            // 
            // toolStripSeparator3
            // 
            this.toolStripSeparator3.Name = "toolStripSeparator3";
            this.toolStripSeparator3.Size = new System.Drawing.Size(109, 6);
            // 
            // moveTopToolStripMenuItem
            // 
            this.moveTopToolStripMenuItem.Name = "moveTopToolStripMenuItem";
            this.moveTopToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.moveTopToolStripMenuItem.Text = "最上(&S)";
            this.moveTopToolStripMenuItem.Click += new System.EventHandler(this.moveTopToolStripMenuItem_Click);
            // 
            // moveUpToolStripMenuItem
            // 
            this.moveUpToolStripMenuItem.Name = "moveUpToolStripMenuItem";
            this.moveUpToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.moveUpToolStripMenuItem.Text = "上移(&M)";
            this.moveUpToolStripMenuItem.Click += new System.EventHandler(this.moveUpToolStripMenuItem_Click);
            // 
            // moveDownToolStripMenuItem
            // 
            this.moveDownToolStripMenuItem.Name = "moveDownToolStripMenuItem";
            this.moveDownToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.moveDownToolStripMenuItem.Text = "下移(&N)";
            this.moveDownToolStripMenuItem.Click += new System.EventHandler(this.moveDownToolStripMenuItem_Click);
            // 
            // moveBottomToolStripMenuItem
            // 
            this.moveBottomToolStripMenuItem.Name = "moveBottomToolStripMenuItem";
            this.moveBottomToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.moveBottomToolStripMenuItem.Text = "最下(&E)";
            this.moveBottomToolStripMenuItem.Click += new System.EventHandler(this.moveBottomToolStripMenuItem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(109, 6);
            // 
            // deleteToolStripMenuItem
            // 
            this.deleteToolStripMenuItem.Name = "deleteToolStripMenuItem";
            this.deleteToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.deleteToolStripMenuItem.Text = "删除(&D)";
            this.deleteToolStripMenuItem.Click += new System.EventHandler(this.deleteToolStripMenuItem_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            this.toolStripSeparator2.Size = new System.Drawing.Size(109, 6);
            // 
            // showPropertyToolStripMenuItem
            // 
            this.showPropertyToolStripMenuItem.Name = "showPropertyToolStripMenuItem";
            this.showPropertyToolStripMenuItem.Size = new System.Drawing.Size(112, 22);
            this.showPropertyToolStripMenuItem.Text = "属性(&P)";
            this.showPropertyToolStripMenuItem.Click += new System.EventHandler(this.showPropertyToolStripMenuItem_Click);
            // 
            // panelContent
            // 
            this.panelContent.AllowDrop = true;
            this.panelContent.BackColor = System.Drawing.Color.LightGray;
            this.panelContent.ContextMenuStrip = this.contextMenuStripRow;
            this.panelContent.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelContent.Location = new System.Drawing.Point(10, 3);
            this.panelContent.Margin = new System.Windows.Forms.Padding(0);
            this.panelContent.Name = "panelContent";
            this.panelContent.Padding = new System.Windows.Forms.Padding(30, 3, 3, 3);
            this.panelContent.Size = new System.Drawing.Size(277, 19);
            this.panelContent.TabIndex = 3;
            this.panelContent.DragOver += new System.Windows.Forms.DragEventHandler(this.designObject_DragOver);
            this.panelContent.MouseMove += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseMove);
            this.panelContent.Leave += new System.EventHandler(this.panelContent_Leave);
            this.panelContent.DragDrop += new System.Windows.Forms.DragEventHandler(this.designObject_DragDrop);
            this.panelContent.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseDown);
            this.panelContent.Enter += new System.EventHandler(this.panelContent_Enter);
            this.panelContent.DragLeave += new System.EventHandler(this.designObject_DragLeave);
            this.panelContent.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseUp);
            this.panelContent.ControlRemoved += new System.Windows.Forms.ControlEventHandler(this.panelContent_ControlRemoved);
            // 
            // RowDesignObject
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.ContextMenuStrip = this.contextMenuStripRow;
            this.Controls.Add(this.panelContent);
            this.Name = "RowDesignObject";
            this.Padding = new System.Windows.Forms.Padding(10, 3, 3, 3);
            this.Size = new System.Drawing.Size(290, 25);
            this.Load += new System.EventHandler(this.RowDesignObject_Load);
            this.DragOver += new System.Windows.Forms.DragEventHandler(this.designObject_DragOver);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseMove);
            this.DragDrop += new System.Windows.Forms.DragEventHandler(this.designObject_DragDrop);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseDown);
            this.DragLeave += new System.EventHandler(this.panelContent_Leave);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.DesignObject_MouseUp);
            this.contextMenuStripRow.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
