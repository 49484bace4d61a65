/*
 * Builds a selection form derived from frmDetail whose list settings come from the
 * ExtendedProperties of connectionInfo: layout XML, SQL, page size, where and order clauses, keys,
 * caption and import dataset names. The constructor stamps the caption and template ID on the
 * layout, saves it to a file, builds the controls through Init and binds connectionInfo to the
 * list grid. ExecuteQuery later combines the SQL with one where clause, wraps it with paging
 * values in a request document and rebinds the grid. The public properties let callers change the
 * SQL pieces between calls.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Reflection;
using System.Xml;

using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.Components
{
    public class FrmReceiptSelect : frmDetail
    {
        private System.ComponentModel.Container components;

        /// <summary>
        /// Kept from the constructor and passed to Init as the calling form.
        /// </summary>
        Form mainForm;
        Init init;

        string sTemplateID = "";						//模版文件ID
        string sMainID = "";							//子窗口模板ID
        string sSql = "";								//Grid 获取数据的SQL语句
        /// <summary>
        /// Extra where clause set through WhereAs; ExecuteQuery uses it only when sDefaultWhere is
        /// empty.
        /// </summary>
        string sWhereAs = "";							//模板传入参数SQL Where 子句
        string sDefaultWhere = "";						//默认Where 子句
        string sOrderBy = "";							//排序子句
        string sPrimaryKey = "";						//主键列
        string sForeignKey = "";						//外键
        string sUser = "";
        string sImportDSMain = "";						//定义主表的销货提货单关联记录集
        string sImportDSDetail = "";					//定义子表的销货提货单关联记录集

        int iPageSize = 20;								//分页列表每页记录数量
        public string ReturnID = "";

        /// <summary>
        /// ErrDesc must not be null, since its text is read at once; a non-empty value is shown as
        /// an error, yet construction continues.
        /// </summary>
        public FrmReceiptSelect(Form MainForm, string User, string ListMainID, string StatusID, ref object ErrDesc)
		{
			InitializeComponent();
            string strCaption = "";
            mainForm = MainForm;
            
            sUser = User;

            DataSet connectionInfo=new DataSet();
            sTemplateID = TemplateID;

            XmlDocument xmlConfigDocument=new XmlDocument();
            string strInput = "<root ListMainID='" + ListMainID + "' StatusID='" + StatusID + "' />";

            if (ErrDesc.ToString() != "")
            {
                RetailMessageBox.ShowError(ErrDesc.ToString());
                connectionInfo.Dispose();
            }
            try
            {
                // Each setting is read with ToString, so a missing property throws
                // NullReferenceException and a non-numeric PageSize throws FormatException; both
                // are caught below.
                xmlConfigDocument.LoadXml(connectionInfo.ExtendedProperties["OutXML"].ToString());
                sSql = connectionInfo.ExtendedProperties["Sql"].ToString();
                iPageSize = int.Parse(connectionInfo.ExtendedProperties["PageSize"].ToString());
                sDefaultWhere = connectionInfo.ExtendedProperties["DefaultWhere"].ToString();
                sOrderBy = connectionInfo.ExtendedProperties["OrderBy"].ToString();
                sMainID = connectionInfo.ExtendedProperties["FormMainID"].ToString();
                sPrimaryKey = connectionInfo.ExtendedProperties["PrimaryKey"].ToString();
                sForeignKey = connectionInfo.ExtendedProperties["ForeignKey"].ToString();
                strCaption = connectionInfo.ExtendedProperties["Caption"].ToString();
                sImportDSMain = connectionInfo.ExtendedProperties["ImportDSMain"].ToString();
                sImportDSDetail = connectionInfo.ExtendedProperties["ImportDSDetail"].ToString();
            }
            catch (Exception ex)
            {
                // On any read failure the form closes itself and returns before the layout is
                // built, leaving init null, so ExecuteQuery must not be called afterwards.
                RetailMessageBox.ShowError(ex.Message);
                Close();
                return;
            }
            // Caption and template ID are written to the root before saving, so the saved file and
            // Init see the same values.
            xmlConfigDocument.DocumentElement.SetAttribute("Caption", strCaption);
            xmlConfigDocument.DocumentElement.SetAttribute("TemplateID", ListMainID);

            // The path is relative, so the file is written under the process's current directory
            // and is overwritten on each construction.
            xmlConfigDocument.Save("xml\\ReceiptSelect.xml");
            init = new Init(mainForm, this, xmlConfigDocument);
            init.BuildForm("Main");
            // DataSource is set first and DataBind is invoked after it, both by reflection, so the
            // concrete grid type need not be known here.
            init.ListGrid.GetType().InvokeMember("DataSource", BindingFlags.SetProperty, null, init.ListGrid, new Object[] { connectionInfo });
            init.ListGrid.GetType().InvokeMember("DataBind", BindingFlags.InvokeMethod, null, init.ListGrid, null);
        }

        #region char Get & Set

        public string DefaultWhere
        {
            get
            {
                return sDefaultWhere;
            }
            set
            {
                sDefaultWhere = value;
            }
        }

        public string Sql
        {
            get
            {
                return sSql;
            }
            set
            {
                sSql = value;
            }
        }

        public string WhereAs
        {
            get
            {
                return sWhereAs;
            }
            set
            {
                sWhereAs = value;
            }
        }

        public string OrderBy
        {
            get
            {
                return sOrderBy;
            }
            set
            {
                sOrderBy = value;
            }
        }

        public string TemplateID
        {
            get
            {
                return sTemplateID;
            }
            set
            {
                sTemplateID = value;
            }
        }
        public string FormMainID
        {
            get
            {
                return sMainID;
            }
            set
            {
                sMainID = value;
            }
        }
        public string PrimaryKey
        {
            get 
            {
				return sPrimaryKey;
            }
            set 
            {
                sPrimaryKey = value;
            }
        }
        public string ForeignKey
        {
            get
            {
                return sForeignKey;
            }
            set
            {
                sForeignKey = value;
            }
        }
        public string ImportDSMain
        {
            get 
            {
                return sImportDSMain;
            }
            set 
            {
                sImportDSMain = value;
            }
        }
        public string ImportDSDetail
        {
            get 
            {
                return sImportDSDetail;
            }
            set 
            {
                sImportDSDetail = value;
            }
        }
        #endregion

        /// <summary>
        /// Builds the SQL for the current page and rebinds the list grid; needs init from a
        /// successful constructor.
        /// </summary>
        public void ExecuteQuery()
        {
            string strSql = "";
            // sDefaultWhere takes precedence: with sDefaultWhere "a=1" and sWhereAs "b=2" the SQL
            // is sSql + " where a=1", and sWhereAs is used only when sDefaultWhere is empty.
            if (sDefaultWhere == "" && sWhereAs == "")
            {
                strSql = sSql;
            }
            else if (sDefaultWhere != "")
            {
                strSql = sSql + " where " + sDefaultWhere;
            }
            else if (sWhereAs != "")
            {
                strSql = sSql + " where " + sWhereAs;
            }
            else
            {
                strSql = sSql + " where " + sWhereAs + " and " + sDefaultWhere;
            }

            Type gridType = init.ListGrid.GetType();

            DataSet tmpDataSet=new DataSet();
            string currentPage =
                gridType.InvokeMember("CurrentPage", BindingFlags.GetProperty, null, init.ListGrid, null).ToString();//[02]

            XmlDocument refXmlDoc = new XmlDocument();
            // Paging values go into attributes, for example PageSize 20 and PageNumber taken from
            // the grid's CurrentPage property.
            refXmlDoc.LoadXml("<Data PageSize=\"" + iPageSize + "\"  PageNumber=\"" + currentPage + "\" />");
            // The SQL goes into a CDATA section, so characters such as < and & in it need no
            // escaping.
            XmlCDataSection cdata = refXmlDoc.CreateCDataSection(strSql);
            refXmlDoc.DocumentElement.AppendChild(cdata);

            object strReturnMessageText=(object)"";

            if (strReturnMessageText.ToString() != "")
            {
                RetailMessageBox.ShowError(strReturnMessageText.ToString());
                return;
            }

            try
            {
                // Binding failures are shown as a message instead of propagating to the caller.
                gridType.InvokeMember("DataSource", BindingFlags.SetProperty, null, init.ListGrid,
                                      new Object[] { tmpDataSet });
                gridType.InvokeMember("DataBind", BindingFlags.InvokeMethod, null, init.ListGrid, null);
            } 
            catch(Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }

        }

		/// <summary>
		/// 清除默认字段的资源和实例自变量。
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

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器
		/// 修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(624, 416);
            this.DockPadding.All = 4;
            this.Name = "FrmReceiptSelect";
            this.ShowInTaskbar = false;
        }

		#endregion
	}
}
