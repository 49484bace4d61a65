/*
 * A fixed dialog that shows a list of serial numbers page by page in an ExPageGrid. The caller
 * sets SequeData to an XML element whose child elements carry a Value attribute, sets SequeLength,
 * then calls InitForm. InitForm configures the two grid columns and shows page 1. Each page is cut
 * from the child list by PageSize into a fresh DataSet, and the grid's PageNumberChanged event
 * rebuilds it for the page the grid reports.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Business;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    public class frmSequeLookUp : System.Windows.Forms.Form
    {
        #region Windows Form Designer generated code
        private int m_nSequeNumber;
        private int m_nTotalPage;
        private int m_nPageNumber;
        private int m_nTotalRecord;
        private int m_nSequeLength;
        /// <summary>
        /// InitGrid copies this onto the grid, replacing the designer's PageSize of 3.
        /// </summary>
        private int m_nPageSize = 20;
        private System.Xml.XmlElement m_elSequeData;

        private ExPageGrid Grid;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Label lblLine;
        #endregion
		
        #region init
		public frmSequeLookUp()
		{
			InitializeComponent();
            // Must run after InitializeComponent, because it writes to the buttons that method
            // creates.
            ApplyUIText();
            this.BackColor = Style.Instance.MainFormColor;
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }
		#endregion

        #region InitializeComponent

        // Required designer variable.
        private System.ComponentModel.Container components = null;

        //UFIDA generated code
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmSequeLookUp));
            this.Grid = new UFIDA.Retail.Components.ExPageGrid();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.lblLine = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // Grid
            // 
            this.Grid.AllowPager = true;
            this.Grid.BackColor = System.Drawing.SystemColors.Control;
            this.Grid.CurrentPage = 0;
            this.Grid.DataMember = null;
            this.Grid.DataSource = null;
            this.Grid.Dock = System.Windows.Forms.DockStyle.Top;
            this.Grid.HasPageControl = true;
            this.Grid.HidePager = false;
            this.Grid.Location = new System.Drawing.Point(4, 4);
            this.Grid.Name = "Grid";
            this.Grid.PageNum = 1;
            this.Grid.PageSize = 3;
            this.Grid.Size = new System.Drawing.Size(426, 340);
            this.Grid.Sql = null;
            this.Grid.TabIndex = 0;
            this.Grid.TabStop = false;
            this.Grid.TotalPage = 0;
            this.Grid.TotalRecord = 0;
            this.Grid.DataGridDoubleClick += new UFIDA.Retail.Components.CustomEventHandler(this.Grid_DataGridDoubleClick);
            this.Grid.PageNumberChanged += new System.EventHandler(this.Grid_PageNumberChanged);
            // 
            // btnCancel
            // 
            this.btnCancel.Image = ((System.Drawing.Image)(resources.GetObject("btnCancel.Image")));
            this.btnCancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnCancel.Location = new System.Drawing.Point(221, 352);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(91, 24);
            this.btnCancel.TabIndex = 20;
            this.btnCancel.Text = "   取 消(&C)";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Image = ((System.Drawing.Image)(resources.GetObject("btnOK.Image")));
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnOK.Location = new System.Drawing.Point(128, 352);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(80, 24);
            this.btnOK.TabIndex = 19;
            this.btnOK.Text = "   确 定(&O)";
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // lblLine
            // 
            this.lblLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblLine.Location = new System.Drawing.Point(0, 344);
            this.lblLine.Name = "lblLine";
            this.lblLine.Size = new System.Drawing.Size(536, 2);
            this.lblLine.TabIndex = 16;
            // 
            // frmSequeLookUp
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(434, 383);
            this.Controls.Add(this.lblLine);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.Grid);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSequeLookUp";
            this.Padding = new System.Windows.Forms.Padding(4);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "查看序列号";
            this.ResumeLayout(false);

        }
        #endregion

        #region Properties
		public int SequeNumber
		{
			get{ return m_nSequeNumber; }
			set{ m_nSequeNumber = value; }
		}

        public System.Xml.XmlElement SequeData
        {
            get { return m_elSequeData; }
            set
            {
                m_elSequeData = value;
                // Assigning data restarts at page 1. Null is replaced by an empty <Root/> element
                // so children can be counted and sliced without null checks, and the count is
                // cached for InitGrid.
                m_nPageNumber = 1;
                if (m_elSequeData == null)
                {
                    XmlDocument loDoc = new XmlDocument();
                    loDoc.LoadXml("<Root/>");
                    m_elSequeData = loDoc.DocumentElement;
                    m_nTotalRecord = 0;
                }
                else
                {
                    m_nTotalRecord = m_elSequeData.ChildNodes.Count;
                }
            }
        }

        public int PageNumber
        {
            get { return m_nPageNumber; }
            set { m_nPageNumber = value; }
        }

        public int PageSize
        {
            get { return m_nPageSize; }
            set { m_nPageSize = value; }
        }

        public int TotalPage
        {
            get { return m_nTotalPage; }
            set { m_nTotalPage = value; }
        }

        public int TotalRecord
        {
            get
            {
                // Counts the current children live and ignores m_nTotalRecord, which the setter
                // writes and InitGrid reads.
                if (m_elSequeData == null)
                {
                    return 0;
                }
                else
                {
                    return m_elSequeData.ChildNodes.Count ;
                }
            }
            set { m_nTotalRecord = value; }
        }

        public int SequeLength
        {
            get { return m_nSequeLength; }
            set { m_nSequeLength = value; }
        }
        #endregion

        #region Func: InitForm
        public void InitForm()
        {
            if (m_elSequeData == null)
            {
                return;
            }
            // Writes the serial length onto the caller's own element as SerialNoLen. The grid must
            // be set up before the first JumpToPage, because building a page reads Grid.TotalPage.
            m_elSequeData.SetAttribute("SerialNoLen",m_nSequeLength.ToString());
            InitGrid();
            JumpToPage(1);
        }
        #endregion

        #region Func: InitGrid
        private void InitGrid()
        {
            XmlDocument loDoc = new XmlDocument();
            // Defines two read-only centred columns bound to flotNo and fchrSeque, the column
            // names the page tables create.
            loDoc.LoadXml("<ListGrid Assembly='1' ControlType='7' Name='MainDataGrid' Captions='序号,序列号' Aligns='C,C' Widths='60,240' MappingNames='flotNo,fchrSeque' Formats=',' Controls='No,No' Properties='No,No' ColumnType='T,T' ReadOnlys='1,1' ReadOnly='0'/>");
            Grid.PageSize = m_nPageSize;
            Grid.InitGrid(loDoc.DocumentElement);
            Grid.TotalRecord = m_nTotalRecord;
        }
        #endregion

        #region ConvertToDataSet
        private DataSet ConvertToDataSet()
        {
            DataTable loTable = new DataTable(ApplicationConstraints.DetailTableName);
            loTable.Columns.Add(new DataColumn("flotNo",typeof(int)));
            loTable.Columns.Add(new DataColumn("fchrSeque", typeof(string)));
            DataRow ldr;
            foreach (XmlElement elem in this.m_elSequeData.ChildNodes)
            {
                ldr = loTable.NewRow();
                // Row numbers come from each element's No attribute via int.Parse, so a child
                // without a numeric No makes this throw.
                ldr["flotNo"] = int.Parse(elem.GetAttribute("No"));
                ldr["fchrSeque"] = elem.GetAttribute("Value");
                loTable.Rows.Add(ldr);
            }
            DataSet ldsMain = new DataSet(ApplicationConstraints.DetailTableName);
            ldsMain.Tables.Add(loTable);
            ldsMain.ExtendedProperties.Add("TotalPage", m_nTotalPage);
            ldsMain.ExtendedProperties.Add("TotalRecord", m_nTotalRecord);
            return ldsMain;
        }
        #endregion

        #region CreateCurrentPage
        private DataSet CreateCurrentPage(int pageNumber)
        {
            int i, j;
            int lnTotalPage = Grid.TotalPage;
            if (lnTotalPage == 0)
            {
                return null;
            }
            // A page number past the end shows the last page, but JumpToPage still stores the
            // requested number on the grid.
            if (pageNumber > lnTotalPage)
            {
                pageNumber = lnTotalPage;
            }
            DataSet ldsCurPage= new DataSet(ApplicationConstraints.DetailTableName);
            DataTable loTable = new DataTable(ApplicationConstraints.DetailTableName);
            loTable.Columns.Add(new DataColumn("flotNo", typeof(int)));
            loTable.Columns.Add(new DataColumn("fchrSeque", typeof(string)));
            XmlElement lelem;
            DataRow ldr;
            
            i = 0;
            j = 0;  
            // Rows [i, j) of the child list form the page, with j capped at the child count. With
            // PageSize 20, 45 children and page 3: i = 40 and j = 60 capped to 45, giving 5 rows.
            // pageNumber must be at least 1.
            i = m_nPageSize * (pageNumber - 1);
            j = m_nPageSize * pageNumber;

            if(j > m_elSequeData.ChildNodes.Count)
            {
                j = m_elSequeData.ChildNodes.Count;
            }

            for (int n = i; n < j; n++)
            {
                lelem = m_elSequeData.ChildNodes[n] as XmlElement;
                ldr = loTable.NewRow();
                // The zero-based position in the whole list, so page 3 above shows 40 to 44 rather
                // than each element's No attribute.
                ldr["flotNo"] = n;
                ldr["fchrSeque"] = lelem.GetAttribute("Value");
                loTable.Rows.Add(ldr);
            }

            ldsCurPage.Tables.Add(loTable);
            ldsCurPage.ExtendedProperties.Add("TotalPage", Grid.TotalPage);
            ldsCurPage.ExtendedProperties.Add("TotalRecord", m_elSequeData.ChildNodes.Count);
            return ldsCurPage;
        } 
        #endregion

        #region JumpToPage
        private void JumpToPage(int n)
        {
            Grid.DataSource = CreateCurrentPage(n);
            Grid.CurrentPage = n;
            Grid.PageNum = n;
            // Must match the table name used in CreateCurrentPage for DataBind to find the rows.
            Grid.DataMember = ApplicationConstraints.DetailTableName;
            Grid.DataBind();
        }
        #endregion

        #region EventHandler
        private void Grid_PageNumberChanged(object sender, EventArgs e)
        {
            JumpToPage(Grid.PageNum);    
        }

        private void Grid_DataGridDoubleClick(object sender, gerenalEventAgrs e)
        {
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Both buttons only close the dialog; neither sets DialogResult here.
            this.Close();  
        }

        private void btnOK_Click(object sender, System.EventArgs e)
        {
            this.Close();
        }
        #endregion

        #region ApplyUIText
        private void CustomApplyUIText()
        {

        }

        private void ApplyUIText()
        {
            this.btnCancel.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSequeLookUp_btnCancel_Text;
            this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSequeLookUp_btnOK_Text;
            this.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmSequeLookUp_Text;
        }
        #endregion
    }
}
