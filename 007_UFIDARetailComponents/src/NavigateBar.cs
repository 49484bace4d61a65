/*
 * Paging bar that shows the record count, the page count and the current page index in lblDesc.
 * Each of the three property setters redraws the description through ShowDesc, and the previous
 * and next links share a single click handler.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 分页导航栏。
	/// </summary>
	public class NavigateBar : System.Windows.Forms.UserControl
	{
		private System.Windows.Forms.LinkLabel lblPrev;
		private System.Windows.Forms.LinkLabel lblNext;

		/// <summary> 
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.Container components = null;
        private System.Windows.Forms.Label lblDesc;
        private int m_nCurrentPageIndex, m_nPageSize, m_nRecordCount;

		public NavigateBar()
		{
			// 该调用是 Windows.Forms 窗体设计器所必需的。
			InitializeComponent();
            // ShowDesc runs after ApplyUIText, so the resource text set for lblDesc is replaced
            // right away by the formatted description.
            ApplyUIText();
            this.CustomApplyUIText();
            this.ShowDesc ();

		}

		/// <summary> 
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
            this.lblPrev = new System.Windows.Forms.LinkLabel();
            this.lblNext = new System.Windows.Forms.LinkLabel();
            this.lblDesc = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblPrev
            // 
            this.lblPrev.AutoSize = true;
            this.lblPrev.Location = new System.Drawing.Point(352, 8);
            this.lblPrev.Name = "lblPrev";
            this.lblPrev.Size = new System.Drawing.Size(59, 12);
            this.lblPrev.TabIndex = 1;
            this.lblPrev.TabStop = true;
            this.lblPrev.Text = "前一页(&P)";
            this.lblPrev.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblFirst_LinkClicked);
            // 
            // lblNext
            // 
            this.lblNext.AutoSize = true;
            this.lblNext.Location = new System.Drawing.Point(416, 8);
            this.lblNext.Name = "lblNext";
            this.lblNext.Size = new System.Drawing.Size(59, 12);
            this.lblNext.TabIndex = 2;
            this.lblNext.TabStop = true;
            this.lblNext.Text = "下一页(&N)";
            this.lblNext.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lblFirst_LinkClicked);
            // 
            // lblDesc
            // 
            this.lblDesc.AutoSize = true;
            this.lblDesc.Location = new System.Drawing.Point(8, 8);
            this.lblDesc.Name = "lblDesc";
            this.lblDesc.Size = new System.Drawing.Size(269, 12);
            this.lblDesc.TabIndex = 4;
            this.lblDesc.Text = "共计查询26到满足条件的记录 共2页 当前为第2页";
            // 
            // NavigateBar
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblDesc);
            this.Controls.Add(this.lblNext);
            this.Controls.Add(this.lblPrev);
            this.Name = "NavigateBar";
            this.Size = new System.Drawing.Size(480, 32);
            this.Resize += new System.EventHandler(this.NavigateBar_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#region Property
    /// <summary> 
    /// 当前页索引 
    /// </summary>
		public int CurrentPageIndex
		{
			get { return this.m_nCurrentPageIndex;}
			set { this.m_nCurrentPageIndex = value;
		            ShowDesc (); }
		}
    /// <summary> 
    /// 每页大小 
    /// </summary>
		public int PageSize
		{
			get { return this.m_nPageSize;}
			set { m_nPageSize = value;
        ShowDesc ();
      }
		}
    /// <summary> 
    /// 记录总数 
    /// </summary>
		public int RecordCount
		{
			get { return this.m_nRecordCount;}
			set { this.m_nRecordCount = value;
          ShowDesc ();}
		}
    /// <summary> 
    /// 显示描述说明
    /// </summary>
    private void ShowDesc ()
    {
      // A page size of 0 is replaced by 20 and kept in the field, which also prevents division by
      // zero.
      if (m_nPageSize == 0)
      {
        m_nPageSize = 20;
      }

      // Rounds up: 26 records with 20 per page give (26+19)/20 = 2 pages, and 0 records give 0
      // pages.
      int pagecount = (m_nRecordCount + m_nPageSize - 1) / m_nPageSize;
      this.lblDesc.Text = string.Format(UFIDA_Retail_Components.RES_STR_INFO_0208, this.m_nRecordCount, pagecount.ToString(), this.m_nCurrentPageIndex);
    }
		#endregion

		private void lblFirst_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
		}

		private void NavigateBar_Resize(object sender, System.EventArgs e)
		{
			// Fixes the height at 20 on every resize and aligns the three labels 1 pixel from the
			// top.
			this.Height = 20;
			this.lblPrev.Top = 1; 
			this.lblDesc.Top = 1; 
			this.lblNext.Top = 1;
		}

    private void CustomApplyUIText()
    {

    }

    /// <summary>
    /// apply ui text
    /// </summary>
    private void ApplyUIText()
    {
      this.lblPrev.Text = UFIDA_Retail_Components.RES_STR_CONTROL_NavigateBar_lblPrev_Text;
      this.lblNext.Text = UFIDA_Retail_Components.RES_STR_CONTROL_NavigateBar_lblNext_Text;
      this.lblDesc.Text = UFIDA_Retail_Components.RES_STR_CONTROL_NavigateBar_lblDesc_Text;
    }
	}
}
