/*
 * Shows a checkbox tree of category rows read through a reference template file, and turns the
 * categories the user ticks into comma-joined RefName, RefNo and RefID strings. The XmlDocument
 * constructor copies settings from the document's root attributes, then Init loads the template
 * file, optionally runs its parsers, and shows the form modally. Once the form is shown, BuildTree
 * fills the tree and sets xeAssignValue. Mouse clicks then keep parent and child check marks
 * consistent. On OK, SetResult maps each AssignValue entry's Type to one result property and its
 * Value to the column read from each node's DataRow. Other members cover a grid-style variant:
 * they page rows through SQLSource or a custom SQL text, collect ticked rows from dsCache or
 * dsSelected, and append chosen row values to templateDocument as child elements.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;
using System.Globalization;


namespace UFIDA.Retail.Components
{
	/// <summary>
	/// Summary description for frmItemType.
	/// </summary>
	public class frmItemType : System.Windows.Forms.Form
	{
        /// <summary>
        /// Separates several column names inside one AssignValue Value. getFieldValue returns a
        /// value only when there is exactly one name, while getFieldValueSpecial joins the visible
        /// ones.
        /// </summary>
        private const string REF_FILE_SPLITE = ",";
        /// <summary>
        /// Joins display parts in getFieldValueSpecial. CallDataAccess cuts a search key at its
        /// first occurrence, so "A01 - Apple" is searched as "A01".
        /// </summary>
        private const string DISPLAY_SPLITE = " - ";
        #region 打开分组
        /// <summary>
        /// Base names of the icon files BuildTree loads from the image directory. The second
        /// constant supplies the tree's normal image (index 0) and the first its selected image
        /// (index 1).
        /// </summary>
        private const string ICO_FILE_DAKAI = "打开";
        private const string ICO_FILE_FENZU = "分组";
        #endregion
		/// <summary>
		/// Rows for the grid-style paths, replaced by a successful parser run in Init and refilled
		/// by CallDataAccess; the tree itself loads its own DataSet.
		/// </summary>
		private System.Data.DataSet dsDataSource = new System.Data.DataSet();
        /// <summary>
        /// CallDataAccess points this at dsDataSource before the template query, so both names
        /// refer to one DataSet that GetReferData fills.
        /// </summary>
        private System.Data.DataSet objDs = new System.Data.DataSet();
        /// <summary>
        /// Result document. LoadTemplate replaces the document passed to the constructor, the
        /// select-result methods append child elements to its root, and ResultXml returns it.
        /// </summary>
        private XmlDocument templateDocument;
		/// <summary>
		/// AssignValue element whose children carry Type and Value attributes. BuildTree reassigns
		/// it from the template file, so it must be set before SetResult runs on OK.
		/// </summary>
		private XmlElement xeAssignValue;
		private System.Windows.Forms.TreeView tvTree;
        /// <summary>
        /// RefID, RefName and RefNo hold the last computed result. Cancel leaves them unchanged, so
        /// the caller should check DialogResult before reading them.
        /// </summary>
        private string m_sRefID = "";
        private string m_sRefName = "";
        private string m_sRefNo = "";
        private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Button btnExit;
        private System.Windows.Forms.Button btnOK;
		/// <summary>
		/// Required designer variable.
		/// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// dsCache is read by the multi-select result methods, whose tables need a SelectColumnName
        /// column that converts to bool.
        /// </summary>
        private System.Data.DataSet dsSettings = new DataSet();
        private System.Data.DataSet dsCache = new DataSet();
        /// <summary>
        /// Holds the parsers that LoadTemplate loads from the template. Init runs them only when
        /// IsParserDefined is true.
        /// </summary>
        private RefParserManager oRefMgr = new RefParserManager();
        private string _templateID;
        private string _parentCondition;
        private string _referTemplate = "";
        private string _mainCaption = "";
        private bool _mustShowForm;
        /// <summary>
        /// When empty, Init gives the parser ParentCondition instead; a non-empty value overrides
        /// it for the parser only.
        /// </summary>
        private string _parserparentCondition = string.Empty;
        private bool customDataGridDoubleClick;
        private bool _allowExclude;
        private int _selectedPanelHeight = 100;
        /// <summary>
        /// Starts at int.MaxValue, meaning no limit until a caller sets one.
        /// </summary>
        private int maxSelectCount = int.MaxValue;
        #region property
        /// <summary>
        /// Get or set the name of Refer Template
        /// </summary>
        public string ReferTemplate
        {
            get
            {
                return this._referTemplate;
            }
            set
            {
                this._referTemplate = value;
            }
        }
        /// <summary>
        /// Get or set the title of dialog.
        /// </summary>
        public string MainCaption
        {
            get
            {
                return this._mainCaption;
            }
            set
            {
                this._mainCaption = value;
            }
        }
		/// <summary>
        /// Get or set the templateId that should be include in the result
		/// </summary>
		public string TemplateID
		{
			get
			{
				return _templateID;
			}
			set
			{
				_templateID = value;
			}
		}
        /// <summary>
        /// Get or set the parent condition as "ParentID = 'xxx'"
        /// </summary>
        public string ParentCondition
        {
            // Used as the base of the ParentCondition attribute sent by CallDataAccess; a
            // non-empty TypeCondition is appended to it with " AND ".
            get
            {
                return _parentCondition;
            }
            set
            {
                _parentCondition = value;
            }
        }
        /// <summary>
        /// Condition for the parser in Init only. CallDataAccess always uses ParentCondition.
        /// </summary>
        public string ParserParentCondition
        {
            get
            {
                return _parserparentCondition;
            }
            set
            {
                _parserparentCondition = value;
            }
        }
        /// <summary>
        /// Get or set a flag indicating whether the form should show 
        /// when the findings is only one record.
        /// </summary>
        public bool MustShowForm
        {
            get
            {
                return this._mustShowForm;
            }
            set
            {
                this._mustShowForm = value;
            }
        }
        public string RefID
		{
			get
			{
				return m_sRefID;
			}
			set
			{
				m_sRefID = value;
			}
		}

		public string RefNo
		{
			get
			{
				return m_sRefNo;
			}
			set
			{
				m_sRefNo = value;
			}
		}

		public string RefName
		{
			get
			{
				return m_sRefName;
			}
			set
			{
				m_sRefName = value;
			}
		}
        /// <summary>
        /// Only stored and exposed here.
        /// </summary>
        public bool CustomDataGridDoubleClick
        {
            get
            {
                return this.customDataGridDoubleClick;
            }
            set
            {
                this.customDataGridDoubleClick = value;
            }
        }
        public bool AllowExclude
        {
            get
            {
                return this._allowExclude;
            }
            set
            {
                this._allowExclude = value;
            }
        }
        /// <summary>
        /// Only stored and exposed here.
        /// </summary>
        public int SelectedPanelHeight
        {
            get
            {
                return _selectedPanelHeight;
            }
            set
            {
                _selectedPanelHeight = value;
            }
        }
        /// <summary>
        /// When non-empty, CallDataAccess runs this SQL directly with its own paging instead of
        /// sending a template request through SQLSource.
        /// </summary>
        public string CustomSQL
        {
            get
            {
                return customSQL;
            }
            set
            {
                customSQL = value;
            }
        }
        /// <summary>
        /// Read by GetResultStringForSelectedPanel, which takes every row of every table. Null
        /// yields empty result strings.
        /// </summary>
        public DataSet SelectedDataSet
        {
            get
            {
                return this.dsSelected;
            }
            set
            {
                this.dsSelected = value;
            }
        }        
        public int MaxSelectCount
        {
            get
            {
                return this.maxSelectCount;
            }
            set
            {
                this.maxSelectCount = value;
            }
        }
        /// <summary>
        /// GetButtonToFocus looks up GridEnterFocusButtonName among this panel's controls.
        /// </summary>
        public FlowLayoutPanel FootPanel
        {
            get
            {
                return this.flowLayoutPanelFoot;
            }
        }
        /// <summary>
        /// Matched case-sensitively against button names in the foot panel. Null, empty or no match
        /// falls back to btnOK.
        /// </summary>
        public string GridEnterFocusButtonName
        {
            get
            {
                return this.gridEnterFocusButtonName;
            }
            set
            {
                this.gridEnterFocusButtonName = value;
            }
        }
        /// <summary>
        /// Defaults to true, in which case PerformButtonClick clicks the focused button as well as
        /// focusing it.
        /// </summary>
        public bool GridEnterAutoClick
        {
            get
            {
                return this.gridEnterAutoClick;
            }
            set
            {
                this.gridEnterAutoClick = value;
            }
        }
        public Button OKButton
        {
            get
            {
                return this.btnOK;
            }
        }
        #endregion
        
        private string _TypeCondition = "";
        /// <summary>
        /// Set by treeView1_AfterSelect from the template's Condition entry. CallDataAccess appends
        /// it to ParentCondition with " AND " when it is not empty.
        /// </summary>
        public string TypeCondition
        {
            get
            {
                return _TypeCondition;
            }
            set
            {
                _TypeCondition = value;
            }
        }

        #region delete button

        private bool blnShowDeleteButton;
        public bool ShowDeleteButton
        {
            get
            {
                return this.blnShowDeleteButton;
            }
            set
            {
                this.blnShowDeleteButton = value;
            }
        }

        #endregion
        #region 参照选择批量修改新增属性
        private string strMainTableName = "";
        /// <summary>
        /// These five values are read from same-named root attributes of the document in
        /// LoadFromXmlDocument.
        /// </summary>
        public string MainTableName
        {
            set
            {
                strMainTableName = value;
            }
            get
            {
                return strMainTableName;
            }
        }
        private string strDetailTableName = "";
        public string DetailTableName
        {
            set
            {
                strDetailTableName = value;
            }
            get
            {
                return strDetailTableName;
            }
        }
        private string strMainPrimaryKey = "";
        public string MainPrimaryKey
        {
            set
            {
                strMainPrimaryKey = value;
            }
            get
            {
                return strMainPrimaryKey;
            }
        }
        private string strDetailForeignKey = "";
        public string DetailForeignKey
        {
            set
            {
                strDetailForeignKey = value;
            }
            get
            {
                return strDetailForeignKey;
            }
        }
        private string strMainPrimaryKeyAlias = "";
        public string MainPrimaryKeyAlias
        {
            set
            {
                strMainPrimaryKeyAlias = value;
            }
            get
            {
                return strMainPrimaryKeyAlias;
            }
        }
      
       

        #endregion
        #region 参照选择批量修改新增属性
        private System.Windows.Forms.Form frmOwnerForm;
        /// <summary>
        /// When set, Init shows the dialog with this form as its owner; otherwise it shows it
        /// without an owner.
        /// </summary>
        public System.Windows.Forms.Form OwnerForm
        {
            set
            {
                frmOwnerForm = value;
            }
            get
            {
                return frmOwnerForm;
            }
        }
        #endregion


        private bool _AlwaysShowSelForm = false;
        public bool AlwaysShowSelForm
        {
            set
            {
                _AlwaysShowSelForm = value;
            }
            get
            {
                return _AlwaysShowSelForm;
            }
        }



        /// <summary>
        /// ApplyUIText runs after InitializeComponent so the resource strings replace the
        /// designer's literal button texts. The tree is built in the Shown handler, which runs only
        /// after the XmlDocument constructor has set TemplateID and Init has called ShowDialog.
        /// </summary>
        public frmItemType()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            this.ApplyUIText();

            this.Shown += new EventHandler(frmItemType_Shown);
        }

        /// <summary>
        /// BuildTree runs before InitTree, so the click handler that propagates check marks is
        /// attached only once the nodes exist.
        /// </summary>
        void frmItemType_Shown(object sender, EventArgs e)
        {
            
            BuildTree();
            InitTree();
        }

        /// <summary>
        /// Initialize the instance of frmItemType
        /// </summary>
        /// <param name="document">The XmlDocument containing the settings and attributes</param>
        public frmItemType(XmlDocument document) : this()
        {	
			// Init calls ShowDialog, so this constructor does not return until the dialog closes;
			// a failure before that shows a message and the form is never shown. An empty
			// TemplateID only makes LoadFromXmlDocument show a warning; Init still runs.
			try
			{
				//载入对话框
				this.LoadFromXmlDocument(document);
                this.Init();
			}
			catch(Exception ex)
			{
                RetailMessageBox.ShowError(ex.Message);
			}			
		}

        /// <summary>
        /// Leaves RefID, RefNo and RefName as they were.
        /// </summary>
        private void btnExit_Click(object sender, EventArgs e)
        {
            //系统返回取消
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // Results are computed before DialogResult is set and the form closes, so they are
            // ready when ShowDialog returns to the caller.
            this.SetResult();
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void InitTree()
        {
            // Each call adds another subscription, so this is called from the Shown handler once
            // per showing.
            tvTree.MouseClick += new MouseEventHandler(tvTree_MouseClick);
        }

    
        private void tvTree_MouseClick(object sender, MouseEventArgs e)
        {
         
            // GetNodeAt uses the click point, so a click on an empty area finds no node and does
            // nothing. The node's current Checked state is pushed down to its whole subtree first,
            // then every ancestor is recomputed from its children.
            TreeNode node = tvTree.GetNodeAt(new Point(e.X, e.Y));
            if (node != null)
            {
                SetChildNodesState(node);
                ChangeParent(node);
            }
        }

        private void SetChildNodesState(TreeNode node)
        {
            // Depth-first copy of the clicked node's state. Leaves have no Nodes, which ends the
            // recursion.
            foreach(TreeNode tn in node.Nodes)
            {
                tn.Checked = node.Checked;
                SetChildNodesState(tn);
            }
        }

        private void ChangeParent(TreeNode node)
        {
                
            if(node.Parent != null)
            {
                // A parent ends up checked only when every one of its children is checked. For
                // example, with 2 of 3 checked it is cleared, and with 3 of 3 it is set. The call
                // then repeats one level up until it reaches the caption node, whose Parent is
                // null.
                int counter = 0;
                foreach(TreeNode tn in node.Parent.Nodes)
                {
                    if(tn.Checked)
                    {
                        counter ++;
                    }
                }
                
                if(counter == 0)
                {
                    node.Parent.Checked = false;
                }

                if(counter == node.Parent.Nodes.Count)
                {
                    node.Parent.Checked = true;
                }
                else
                {
                    node.Parent.Checked = false;
                }
                this.ChangeParent(node.Parent);
            }
        }

        private void SetResult()
        {
            // Only the Types "typename", "typeno" and "typeid" are handled, in any letter case;
            // the Value attribute names the DataRow column to read. Names are joined plainly,
            // while numbers and IDs are wrapped in LeftMark and RightMark. Any exception is only
            // logged, so properties set before the failure keep their new values and the rest keep
            // their old ones.
            try
            {    
                string nodeValue;
                foreach(XmlElement xe in xeAssignValue.ChildNodes)
				{
					nodeValue = xe.GetAttribute("Value").ToString();
					switch(xe.GetAttribute("Type").ToLower())
					{
						case "typename":  //分类名称
							this.RefName = this.GetResultNameForTree(nodeValue);
							break;
						case "typeno":  //分类别号
							this.RefNo = this.GetResultStringForTree(nodeValue);
							break;
						case "typeid":  //分类ID
							this.RefID = this.GetResultStringForTree(nodeValue);
							break;
					}
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLine(ex.Message);
            }
        }


        #region 从树中取值

        /// <summary>
        /// 根据字段名获取树中的选择
        /// </summary>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        private string GetResultStringForTree(string fieldName)
        {
            // Collects checked leaf nodes (those without children) from the whole tree and wraps
            // each value in the marks. A checked branch contributes only through its leaves. For
            // example, leaves with IDs 3 and 7 ticked and both marks set to a quote give
            // "'3','7'". The first leaf's value is taken even when empty; later empty values are
            // skipped.
            string result = string.Empty;
            foreach (TreeNode tn in tvTree.Nodes)
            {
                if (tn.Checked && tn.Nodes.Count == 0)
                {
                    DataRow row = tn.Tag as System.Data.DataRow;
                    // Leaf nodes' Tag holds the DataRow stored by BuildTree; the caption node has
                    // no Tag but always takes the branch below when it has children.
                    if (result == string.Empty)
                    {
                        result = string.Format("{0}{1}{2}", this.LeftMark, this.getFieldValue(row, fieldName), this.RightMark);
                    }
                    else
                    {
                        string resultStr = this.getFieldValue(row, fieldName);
                        if (resultStr != string.Empty)
                        {
                            result += "," + string.Format("{0}{1}{2}", this.LeftMark, resultStr, this.RightMark);
                        }
                    }
                }
                else if (tn.Nodes.Count > 0)
                {
                    if (result == string.Empty)
                    {
                        result = this.GetResultStringForNode(fieldName,tn);
                    }
                    else
                    {
                        string resultStr = this.GetResultStringForNode(fieldName, tn);
                        if (resultStr != string.Empty)
                        {
                            result += "," + resultStr;
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Same rule as GetResultStringForTree, applied recursively to one node's children, so
        /// leaves at any depth are found.
        /// </summary>
        private string GetResultStringForNode(string fieldName, TreeNode node)
        {
            string result = string.Empty;
            foreach (TreeNode tn in node.Nodes)
            {
                if (tn.Checked && tn.Nodes.Count == 0)
                {
                    DataRow row = tn.Tag as System.Data.DataRow;
                    if (result == string.Empty)
                    {
                        result = string.Format("{0}{1}{2}", this.LeftMark, this.getFieldValue(row, fieldName), this.RightMark);
                    }
                    else
                    {
                        string resultStr = this.getFieldValue(row, fieldName);
                        if (resultStr != string.Empty)
                        {
                            result += "," + string.Format("{0}{1}{2}", this.LeftMark, resultStr, this.RightMark);
                        }
                    }
                }
                else if (tn.Nodes.Count > 0)
                {
                    if (result == string.Empty)
                    {
                        result = this.GetResultStringForNode(fieldName, tn);
                    }
                    else
                    {
                        string resultStr = this.GetResultStringForNode(fieldName, tn);
                        if (resultStr != string.Empty)
                        {
                            result +=  "," + resultStr;
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// 根据字段名获取树中的显示字段
        /// </summary>
        /// <param name="fieldName"></param>
        /// <returns></returns>
        private string GetResultNameForTree(string fieldName)
        {
            // Names are joined without marks. Top-level nodes need to be checked leaves to count,
            // and deeper levels follow GetResultNameForNode.
            string result = string.Empty;
            foreach (TreeNode tn in tvTree.Nodes)
            {
                if (tn.Checked && tn.Nodes.Count == 0)
                {
                    DataRow row = tn.Tag as System.Data.DataRow;
                    if (result == string.Empty)
                    {
                        result = this.getFieldValue(row, fieldName);
                    }
                    else
                    {
                        string resultStr = this.getFieldValue(row, fieldName);
                        if (resultStr != string.Empty)
                        {
                            result += "," + resultStr;
                        }
                    }
                }
                else if (tn.Nodes.Count > 0)
                {
                    if (result == string.Empty)
                    {
                        result = this.GetResultNameForNode(fieldName, tn);
                    }
                    else
                    {
                        string resultStr = this.GetResultNameForNode(fieldName, tn);
                        if (resultStr != string.Empty)
                        {
                            result += "," + resultStr;
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Unlike the ID walk, any checked child counts here, leaf or not, and its subtree is not
        /// searched further; only unchecked branches are descended. A fully ticked branch "Fruit"
        /// with ticked children therefore yields just "Fruit" here, while the ID walk yields one ID
        /// per leaf.
        /// </summary>
        private string GetResultNameForNode(string fieldName, TreeNode node)
        {
            string result = string.Empty;
            foreach (TreeNode tn in node.Nodes)
            {
                if (tn.Checked)
                {
                    DataRow row = tn.Tag as System.Data.DataRow;
                    if (result == string.Empty)
                    {
                        result = this.getFieldValue(row, fieldName);
                    }
                    else
                    {
                        string resultStr = this.getFieldValue(row, fieldName);
                        if (resultStr != string.Empty)
                        {
                            result += "," + resultStr;
                        }
                    }
                }
                else if (tn.Nodes.Count > 0)
                {
                    if (result == string.Empty)
                    {
                        result = this.GetResultNameForNode(fieldName, tn);
                    }
                    else
                    {
                        string resultStr = this.GetResultNameForNode(fieldName, tn);
                        if (resultStr != string.Empty)
                        {
                            result += "," + resultStr;
                        }
                    }
                }
            }
            return result;
        }
        #endregion

        private void SetResultForSelectedPanel()
        {
            // Uses the Types "name", "no" and "id", not the "type…" names the tree uses. Values
            // come from every row of dsSelected, with numbers and IDs wrapped in marks, and the
            // form then closes with OK.
            string nodeValue;
            foreach (XmlElement xe in this.xeAssignValue.ChildNodes)
            {
                nodeValue = xe.GetAttribute("Value").ToString();
                switch (xe.GetAttribute("Type").ToLower())
                {
                    case "name":  //分类名称
                        this.RefName = this.GetResultStringForSelectedPanel(nodeValue, false);
                        break;
                    case "no":  //分类编号
                        this.RefNo = this.GetResultStringForSelectedPanel(nodeValue,true);
                        break;
                    case "id":  //分类ID
                        this.RefID = this.GetResultStringForSelectedPanel(nodeValue, true);
                        break;
                }
            }
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void SetResultForMultiSelect()
        {
            // Results come from rows whose select column is true in every dsCache table. The first
            // such row of each table is also written into templateDocument before the form closes
            // with OK.
            this.SetResultInfo(this.dsCache);
            this.SetResultDocumentForMultiSelect();
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
        
        private bool HasCheckedRow(DataTable dtDetail)
        {
            // Convert.ToBoolean throws on a DBNull or non-convertible select value, so every row
            // needs a real value in that column.
            foreach (DataRow dr in dtDetail.Rows)
            {
                bool check = Convert.ToBoolean(dr[ApplicationConstraints.SelectColumnName]);
                if (check)
                {
                    return true;
                }
            }
            return false;
        }

        private void PerformButtonClick()
        {
            // Focuses the configured foot button, or btnOK, and clicks it too when
            // GridEnterAutoClick is true.
            Button butonToFocus = GetButtonToFocus();
            butonToFocus.Focus();
            if (gridEnterAutoClick)
            {
                butonToFocus.PerformClick();
            }
        }

        private Button GetButtonToFocus()
        {
            if (string.IsNullOrEmpty(this.gridEnterFocusButtonName))
            {
                return this.btnOK;
            }
            // Each control in the foot panel is taken as a Button.
            foreach (Button button in this.flowLayoutPanelFoot.Controls)
            {
                if (button == null)
                {
                    continue;
                }
                if (button.Name.Equals(this.gridEnterFocusButtonName))
                {
                    return button;
                }
            }
            return this.btnOK;
        }

        private void SetResultForSingleSelect(DataSet dsDataSource, int Index)
        {
            // Index must be a valid row position in the detail table. An empty table leaves both
            // the document and the results untouched.
            if (dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows.Count == 0)
            {
                return;
            }
            XmlElement dataValue;
            // Each column becomes a child element of the template root named after the column,
            // with the row's value as text, so column names must be valid XML element names.
            foreach (DataColumn column in dsDataSource.Tables[ApplicationConstraints.DetailTableName].Columns)
            {
                dataValue = this.templateDocument.CreateElement(column.ColumnName);
                dataValue.InnerText = dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows[Index][column.ColumnName].ToString();
                this.templateDocument.DocumentElement.AppendChild(dataValue);
            }
            this.SetResultInfo(dsDataSource.Tables[ApplicationConstraints.DetailTableName].Rows[Index]);
        }

        private void SetResultDocumentForMultiSelect()
        {
            // break stops after the first checked row of each table, so at most one row per table
            // is written, even when several are ticked.
            foreach (DataTable dtDetail in this.dsCache.Tables)
            {
                foreach (DataRow dr in dtDetail.Rows)
                {
                    bool check = Convert.ToBoolean(dr[ApplicationConstraints.SelectColumnName]);
                    if (check)
                    {
                        XmlElement dataValue;
                        foreach (DataColumn column in dtDetail.Columns)
                        {
                            dataValue = this.templateDocument.CreateElement(column.ColumnName);
                            dataValue.InnerText = dr[column.ColumnName].ToString();
                            this.templateDocument.DocumentElement.AppendChild(dataValue);
                        }
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// 根据数据集设置最终选择结果字段
        /// </summary>
        /// <param name="dsResult">被选择后的数据集</param>
        private void SetResultInfo(DataSet dsResult)
        {
            // Uses "name", "no" and "id", and unlike the tree path wraps none of the values in
            // marks.
            string nodeValue;
            foreach (XmlElement xe in this.xeAssignValue.ChildNodes)
            {
                nodeValue = xe.GetAttribute("Value").ToString();
                switch (xe.GetAttribute("Type").ToLower())
                {
                    case "name":  //编码名称
                        this.RefName = this.GetResultStringForMultiSelect(nodeValue, dsResult);
                        break;
                    case "no":  //编码编号
                        this.RefNo = this.GetResultStringForMultiSelect(nodeValue, dsResult);
                        break;
                    case "id":  //编码ID
                        this.RefID = this.GetResultStringForMultiSelect(nodeValue, dsResult);
                        break;
                }
            }
        }

        private string GetResultStringForMultiSelect(string fieldName, DataSet dsResult)
        {
            string result = string.Empty;
            // Only tables whose select column exists and is typed bool are read. Selected rows are
            // joined with commas, empty values included, so selected rows A, unselected B and
            // selected C give "A,C".
            foreach (DataTable dt in dsResult.Tables)
            {
                if (dt.Columns.Contains(ApplicationConstraints.SelectColumnName)
                    && dt.Columns[ApplicationConstraints.SelectColumnName].DataType == typeof(bool))
                {
                    for (int index = 0; index < dt.Rows.Count; index++)
                    {
                        bool blnItemSelected = Tools.GetBoolColumnValue(dt.Rows[index][ApplicationConstraints.SelectColumnName]);
                        if (blnItemSelected)
                        {
                            if (result == string.Empty)
                            {
                                result = this.getFieldValue(dt.Rows[index], fieldName);
                            }
                            else
                            {
                                result += "," + this.getFieldValue(dt.Rows[index], fieldName);
                            }
                        }
                    }
                }
            }
            return result;
        }

        private string GetResultStringForSelectedPanel(string fieldName, bool concatMark)
        {
            // Takes every row without checking a select column; concatMark wraps each value. For
            // example, with marks set to a quote, rows 5 and 9 give "'5','9'".
            string result = string.Empty;
            if (dsSelected == null)
            {
                return string.Empty;
            }
            foreach (DataTable dt in this.dsSelected.Tables)
            {
                for (int index = 0; index < dt.Rows.Count; index++)
                {
                    string fieldValue = getFieldValue(dt.Rows[index], fieldName);
                    if (concatMark)
                    {
                        fieldValue = string.Format("{0}{1}{2}", this.LeftMark, fieldValue, this.RightMark);
                    }
                    if (result == string.Empty)
                    {
                        result = fieldValue;
                    }
                    else
                    {
                        result += "," + fieldValue;
                    }
                }
            }
            return result;
        }
        private string leftMark;
        /// <summary>
        /// LeftMark and RightMark wrap each number or ID value. Left unset they are null, and
        /// string.Format renders null as empty, so values are joined bare.
        /// </summary>
        public string LeftMark
        {
            get
            {
                return leftMark;
            }
            set
            {
                leftMark = value;
            }
        }

        private string rightMark;
        public string RightMark
        {
            get
            {
                return rightMark;
            }
            set
            {
                rightMark = value;
            }
        }



        /// <summary>
        /// 根据数据行设置最终选择结果字段
        /// </summary>
        /// <param name="CurrentDataRow">被选择的数据行</param>
        private void SetResultInfo(DataRow CurrentDataRow)
        {
            // A null row leaves all three results as they were. Only the ID is wrapped in marks
            // here; name and number are copied as read.
            if (CurrentDataRow == null)
            {
                return;
            }
            string nodeValue;
            foreach (XmlElement xe in this.xeAssignValue.ChildNodes)
            {
                nodeValue = xe.GetAttribute("Value").ToString();
                switch (xe.GetAttribute("Type").ToLower())
                {
                    case "name":
                        this.RefName = this.getFieldValue(CurrentDataRow, nodeValue);
                        break;
                    case "no":
                        this.RefNo = this.getFieldValue(CurrentDataRow, nodeValue);
                        break;
                    case "id":
                        this.RefID = string.Format("{0}{1}{2}", this.LeftMark, this.getFieldValue(CurrentDataRow, nodeValue), this.RightMark); 
                        break;
                }
            }
        }
        
		
		public void Init()
		{
            // LoadTemplate must run first because it loads the parsers that IsParserDefined
            // checks. A failed Parse keeps the previous dsDataSource. ShowDialog blocks until the
            // form closes, and any exception up to that point is shown as a message and ends Init.
            try
            {
                this.LoadTemplate();
                object objException = null;
                bool blnExecResult = false;
                if (this.oRefMgr.IsParserDefined)
                {
                    string errMsg = "";
                    oRefMgr.ConnectString = SysPara.GetSysPara("SysConn").ToString();
                    oRefMgr.TemplateID = this.TemplateID;
                    if (this.ParserParentCondition == string.Empty)
                    {
                        oRefMgr.ParentCondition = this.ParentCondition;
                    }
                    else
                    {
                        oRefMgr.ParentCondition = this.ParserParentCondition;
                    }
                    DataSet dsDataSource = null;
                    
                    blnExecResult = oRefMgr.Parse(string.Empty, out dsDataSource, out errMsg);
                    if (blnExecResult)
                    {
                        this.dsDataSource = dsDataSource;
                    }
                }
              
                if (objException != null)
                {
                    RetailMessageBox.ShowError(objException.ToString());
                    return;
                }
                if (OwnerForm == null)
                    ShowDialog();
                else
                    ShowDialog(OwnerForm);
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
                return;
            }
		}

        private void LoadTemplate()
        {
            // Starts from a new document, so whatever the constructor stored in templateDocument
            // is replaced by the file on disk.
            templateDocument = new XmlDocument();
            //载入XML文件
            try
            {
                // The template path is built from the DataPath system parameter and TemplateID, so
                // TemplateID must be set before this runs.
                string docPath = SysPara.GetSysPara("DataPath") + @"\xml\Refer\" + TemplateID + ".xml";
                templateDocument.Load(docPath);

                //过滤XML参照模板中的多语言资源。
                Tools.ApplyXmlResource(templateDocument, Tools.GetResFile(docPath, new CultureInfo(SysPara.GetString("UICultureName"))));

                // Parsers are loaded from the localized file before any ConfigDocument step, so
                // they always come from the file itself.
                oRefMgr.LoadParsers(templateDocument);
                XmlNode configSettings = templateDocument.DocumentElement.SelectSingleNode("ConfigDocument");
                if (null != configSettings)
                {
                    // A ConfigDocument node lets HandleEventHelper produce the working template. A
                    // result that is not an XmlDocument shows an error and returns before
                    // ReferTemplate and MainCaption are read.
                    object lvObject = HandleEventHelper.CallMethod(configSettings, new object[] { templateDocument });
                    XmlDocument lvDocument = lvObject as XmlDocument;
                    if (lvDocument == null)
                    {
                        RetailMessageBox.ShowError(UFIDA_Retail_Components.RES_STR_INFO_0224);
                        return;
                    }
                    templateDocument = lvDocument;
                }
            }
            catch (XmlException ex)
            {
                // Only XML parse errors are handled here; a missing file or any other exception
                // propagates to Init's handler.
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0247 + ex.Message);
                return;
            }
            this.ReferTemplate = this.templateDocument.DocumentElement.GetAttribute("DataSourceLink");
            // SplitPage must parse as an integer. A missing attribute reads as "" and makes
            // int.Parse throw, which Init reports.
            int.Parse(this.templateDocument.DocumentElement.GetAttribute("SplitPage"));
            this.MainCaption = this.templateDocument.DocumentElement.GetAttribute("Caption");
        }
        private void LoadFromXmlDocument(XmlDocument doc)
        {
            // Remaining attributes are read only when TemplateID is non-empty; otherwise a warning
            // is shown and they keep their current values.
            this.templateDocument = doc;
            this.TemplateID = doc.DocumentElement.GetAttribute("TemplateID");
            if (this.TemplateID.Equals(""))
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0248);
                return;
            }
            this.MustShowForm  = Tools.GetBoolColumnValue(doc.DocumentElement.GetAttribute("MustShowForm"));
            this.ParentCondition = Tools.GetStringAttribute(doc.DocumentElement, "ParentCondition");

            //是否显示删除按钮
            this.ShowDeleteButton = UFIDA.Retail.Common.Tools.GetBoolColumnValue(doc.DocumentElement.GetAttribute("ShowDeleteButton"));
            this.MainTableName = UFIDA.Retail.Common.Tools.GetStringAttribute(doc.DocumentElement, "MainTableName");
            this.DetailTableName = UFIDA.Retail.Common.Tools.GetStringAttribute(doc.DocumentElement, "DetailTableName");
            this.MainPrimaryKey = UFIDA.Retail.Common.Tools.GetStringAttribute(doc.DocumentElement, "MainPrimaryKey");
            this.DetailForeignKey = UFIDA.Retail.Common.Tools.GetStringAttribute(doc.DocumentElement, "DetailForeignKey");
            this.MainPrimaryKeyAlias = UFIDA.Retail.Common.Tools.GetStringAttribute(doc.DocumentElement, "MainPrimaryKeyAlias");
        }

        /// <summary>
        /// Includes any result elements appended to the root by the select-result methods.
        /// </summary>
        public string ResultXml
        {
            get
            {
                return this.templateDocument.OuterXml;
            }
        }

        private object CallDataAccess(string keyValue, int pageSize, int pageIndex)
        {
            // Only the part before the first " - " is kept, so a key copied from a joined display
            // value searches by its first part.
            if (keyValue.Contains(DISPLAY_SPLITE))
            {
                keyValue = keyValue.Split(new string[] { DISPLAY_SPLITE }, StringSplitOptions.RemoveEmptyEntries)[0];
            }
            if (string.IsNullOrEmpty(this.CustomSQL))
            {
                // Template path: sends a <Data/> request with TemplateName, KeyValue, PageSize,
                // PageIndex and ParentCondition to SQLSource, which fills the shared DataSet. A
                // non-empty execValue is returned as the message; null means success.
                objDs = this.dsDataSource;
                XmlDocument doc = new XmlDocument();
                doc.LoadXml("<Data/>");
                doc.DocumentElement.SetAttribute("TemplateName", this.ReferTemplate);
                doc.DocumentElement.SetAttribute("KeyValue", keyValue);
                doc.DocumentElement.SetAttribute("PageSize", pageSize.ToString());
                doc.DocumentElement.SetAttribute("PageIndex", pageIndex.ToString());
                string strCondition;
                if (string.IsNullOrEmpty(this.TypeCondition))
                {
                    doc.DocumentElement.SetAttribute("ParentCondition", this.ParentCondition);
                }
                else
                {
                    // For example, ParentCondition "ParentID = 'x'" with TypeCondition "TypeID =
                    // '5'" sends "ParentID = 'x' AND TypeID = '5'".
                    strCondition = this.ParentCondition + " AND " + this.TypeCondition;
                    doc.DocumentElement.SetAttribute("ParentCondition", strCondition);
                }
                string execValue;
                SQLSource objDA = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
                objDA.GetReferData(doc.DocumentElement.OuterXml, objDs, out execValue);
                this.dsDataSource = objDs;
                if (!string.IsNullOrEmpty(execValue))
                {
                    return execValue;
                }
            }
            else
            {
                try
                {
                    // Custom SQL path: the select list is swapped for COUNT(*) from the first FROM
                    // onward, and a trailing ORDER BY is cut off, since the count has no use for
                    // ordering.
                    string sqlExec = AddWhereToSQL(keyValue);
                    // 根据sqlExec，总记录数
                    string sqlCount = "SELECT COUNT(*) " + sqlExec.Substring(sqlExec.ToUpper().IndexOf("FROM"));
                    if (sqlCount.ToUpper().LastIndexOf("ORDER BY") > 0)
                    {
                        sqlCount = sqlCount.Substring(0, sqlCount.ToUpper().LastIndexOf("ORDER BY"));
                    }
                    object objCount = UFIDA.Retail.Utility.SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, sqlCount);
                    int count = Tools.GetIntColumnValue(objCount);
                    // The old detail table is removed so FillDataset creates it again with the new
                    // query's columns.
                    if (this.dsDataSource.Tables.Contains(ApplicationConstraints.DetailTableName))
                    {
                        this.dsDataSource.Tables.Remove(ApplicationConstraints.DetailTableName);
                    }
                    if (count <= 0)
                    {
                        // With no rows counted, the full query is still run and all three paging
                        // properties are set to "0".
                        UFIDA.Retail.Utility.SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, sqlExec, this.dsDataSource, ApplicationConstraints.DetailTableName);
                        this.dsDataSource.ExtendedProperties.Clear();
                        this.dsDataSource.ExtendedProperties.Add("TotalPage", "0");
                        this.dsDataSource.ExtendedProperties.Add("PageNum", "0");
                        this.dsDataSource.ExtendedProperties.Add("TotalRecord", "0");
                    }
                    else
                    {
                        // For example, count 45, pageSize 20 and pageIndex 5 give totalPage 3 (45
                        // / 20 = 2, plus 1 for the remainder). historyCount 80 exceeds 45, so
                        // pageIndex drops to 3, historyCount becomes 40, TOP 60 rows are read, and
                        // FillDataset keeps rows 41 to 45. A pageSize of 0 throws on division, and
                        // the catch returns that message.
                        int historyCount = pageSize * (pageIndex - 1);
                        //计算总页数
                        int totalPage = count / (pageSize);
                        if (count % (pageSize) != 0)
                        {
                            totalPage++;
                        }
                        if (historyCount > (count))
                        {
                            pageIndex = totalPage;
                        }
                        //再次计算startIndex
                        historyCount = (pageIndex - 1) * pageSize;
                        string sqlSelect = string.Format("SELECT TOP {0} {1} ", pageIndex * pageSize, sqlExec.Substring(sqlExec.ToUpper().IndexOf("SELECT") + "SELECT ".Length));

                        UFIDA.Retail.Utility.SqlAccess.FillDataset(SysPara.ConnectionString, CommandType.Text, sqlSelect,this.dsDataSource, ApplicationConstraints.DetailTableName, historyCount, pageSize);
                        // TotalPage, PageNum and TotalRecord are rewritten after every fill, so
                        // they describe the page just loaded.
                        this.dsDataSource.ExtendedProperties.Clear();
                        this.dsDataSource.ExtendedProperties.Add("TotalPage", totalPage.ToString());
                        this.dsDataSource.ExtendedProperties.Add("PageNum", pageIndex.ToString());
                        this.dsDataSource.ExtendedProperties.Add("TotalRecord", count.ToString());
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLine(ex.Message);
                    return ex.Message;
                }
            }
            return null;
        }
        //条件
        private string customSQL = null;

        /// <summary>
        /// A default title is used when MainCaption is empty. The AssignValue element is taken from
        /// the given document, replacing any earlier one.
        /// </summary>
        private void SetDataSettings(XmlDocument doc)
        {
            if (MainCaption == "")
            {
                MainCaption = "参照选择";
            }   
            this.Text = this.MainCaption;
            xeAssignValue = (XmlElement)doc.DocumentElement.SelectSingleNode("AssignValue");
        }

        private System.Data.DataTable SetDTDataGrid(XmlElement Node,string srcTable)
        {
            // Columns are the attribute names of the first child, so the node needs at least one
            // child element, and later children with other attributes contribute only matching
            // names. A missing attribute becomes "".
            System.Data.DataTable ThisDataTable = new System.Data.DataTable(srcTable);
            System.Xml.XmlElement xeField = (XmlElement)Node.FirstChild;
            foreach (XmlAttribute xa in xeField.Attributes)
            {
                ThisDataTable.Columns.Add(xa.LocalName);
            }
            XmlElement xd;
            bool isColumnHidden;
            System.Data.DataRow drNew;
            foreach (XmlElement xe in Node.ChildNodes)
            {
                xd = xe;
                isColumnHidden = this.IsColumnHidden(xd);
                if (isColumnHidden == false)
                {
                    drNew = ThisDataTable.NewRow();
                    foreach (DataColumn dc in ThisDataTable.Columns)
                    {
                        drNew[dc] = xd.GetAttribute(dc.ColumnName).ToString();
                    }
                    ThisDataTable.Rows.Add(drNew);
                }
            }
            return ThisDataTable;
        }

        private bool IsColumnHidden(XmlElement node)
        {
            // An element with no children is always visible. Each Hidden child must pass: a
            // SysPara rule needs ExecuteParamLogic to return true, and an SQL rule needs its
            // scalar result to be exactly "1". An SQL rule that throws is logged and treated as
            // passed, and other Hidden types are ignored.
            if (node.ChildNodes.Count == 0)
            {
                return false;
            }
            string type;
            string functionName;
            string strSql;
            object objValue;
            foreach (XmlElement xeHidden in node)
            {
                if (xeHidden.Name == "Hidden")
                {
                    type = xeHidden.Attributes["Type"].Value;
                    if (type == "SysPara")
                    {
                        functionName = xeHidden.Attributes["ParameterName"].Value;
                        if (SysPara.ExecuteParamLogic(functionName))
                        {
                            continue;
                        }
                        else
                        {
                            return true;
                        }
                    }
                    else if (type == "SQL")
                    {
                        try
                        {
                            strSql = xeHidden.Attributes["Text"].Value;
                            if (!string.IsNullOrEmpty(strSql))
                            {
                                objValue = SqlAccess.ExecuteScalar(UFIDA.Retail.Common.SysPara.ConnectionString, CommandType.Text, strSql);
                                if (objValue == null || objValue.ToString() != "1")
                                {
                                    return true;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteLine("[Components.frmSelect][IsColumnHidden]" + ex.Message);
                        }
                    }
                }
            }
            return false;
        }

        private void UncheckSourceRow(DataTable dtSource, DataRow drToRemove)
        {
            // Clears the select flag of every source row equal to the given row.
            this.SetSourceDataRowCheckState(dtSource, drToRemove, false);
        }
        private void SetSourceDataRowCheckState(DataTable dtSource, DataRow drToRemove, bool check)
        {
            // Rows are matched on every column except the select column, using Equals, so all
            // duplicate rows are set together. The given row must have columns with the same
            // names; DBNull equals DBNull.
            foreach (DataRow dr in dtSource.Rows)
            {
                bool columnsAllMatch = true;
                foreach (DataColumn dc in dtSource.Columns)
                {
                    if (dc.ColumnName == ApplicationConstraints.SelectColumnName)
                    {
                        continue;
                    }
                    else
                    {
                        if (!dr[dc.ColumnName].Equals(drToRemove[dc.ColumnName]))
                        {
                            columnsAllMatch = false;
                            break;
                        }
                    }
                }
                if (columnsAllMatch)
                {
                    dr[ApplicationConstraints.SelectColumnName] = check;
                }
            }
        }


        public string getRefNameByID(string strID)
        {
            try
            {
                string ID = string.Empty;
                string strRefName = string.Empty;
                string strFilter = string.Empty;
                XmlDocument loTemplateDocument = new XmlDocument();
                string docPath = SysPara.GetSysPara("DataPath") + @"\xml\Refer\" + TemplateID + ".xml";
                loTemplateDocument.Load(docPath);
                Tools.ApplyXmlResource(loTemplateDocument, Tools.GetResFile(docPath, new CultureInfo(SysPara.GetString("UICultureName"))));
                XmlElement loAssignValue = (XmlElement)loTemplateDocument.DocumentElement.SelectSingleNode("AssignValue");
                string loNodeValue;
                // The variable ID receives the Value of the "name" entry and strRefName the Value
                // of the "id" entry. The filter then reads "<id column>='<strID>'", and the name
                // column is returned from the first matching row.
                foreach (XmlElement xe in loAssignValue.ChildNodes)
                {
                    loNodeValue = xe.GetAttribute("Value").ToString();
                    switch (xe.GetAttribute("Type").ToLower())
                    {
                        case "name":  //编码名称
                            ID = loNodeValue;
                            break;
                        case "id":  //编码ID
                            strRefName = loNodeValue;
                            break;
                    }
                }

                strFilter = string.Format(strRefName + "='{0}'", strID);

                DataTable loDT = new DataTable();
                if (loDT == null)
                    loDT = UFIDA.Retail.Utility.SqlAccess.ExecuteDataset(SysPara.ConnectionString, CommandType.Text, CustomSQL).Tables[0];
                if (loDT != null)
                {
                    DataRow[] loRows = loDT.Select(strFilter);
                    if (loRows.Length > 0)
                        return getFieldValueSpecial((loRows[0]), ID);
                }

            }
            catch { }
            // Any exception inside the try gives an empty string with nothing logged.
            return string.Empty;
        }

        private string AddWhereToSQL(string strWhere)
        {
            try
            {
                // 返回最终的SQL
                string sqlResult = string.Empty;
                string filterString = string.Empty;
                // With no custom SQL or no search key, the SQL is returned unchanged.
                if (string.IsNullOrEmpty(this.customSQL) || string.IsNullOrEmpty(strWhere))
                {
                    return this.customSQL;
                }
                // ReferSets rows for this template with fbitFilter=1 list the columns the key may
                // match. The template name has its quotes doubled before being embedded.
                string sTemp = string.Format(@"SELECT * FROM ReferSets WHERE fchrReferName='{0}' AND fbitFilter=1", (this.ReferTemplate ?? string.Empty).Replace("'", "''"));

                DataTable dtETemp = UFIDA.Retail.Utility.SqlAccess.ExecuteDataTable(SysPara.ConnectionString, sTemp);

                if (dtETemp != null && dtETemp.Rows.Count > 0)
                {
                    string sSelectFields = string.Empty;
                    // The select list is the text from the first SELECT to the first FROM. A
                    // filter column is used only when its name appears in that text.
                    sSelectFields = customSQL.Substring(customSQL.ToUpper().IndexOf("SELECT"), customSQL.ToUpper().IndexOf("FROM") - customSQL.ToUpper().IndexOf("SELECT"));
                    foreach (DataRow dr in dtETemp.Rows)
                    {
                        //根据参数显示fchrFieldName
                        if (sSelectFields.Contains(Tools.GetStringColumnValue(dr["fchrFieldName"])))
                        {
                            // A column name matching this pattern is searched only when the system
                            // parameter named by the matched text is true; other names are always
                            // searched.
                            Regex regE = new Regex("fchritemcdef\\d{1,2}", RegexOptions.IgnoreCase);


                            Match mtch = regE.Match(Tools.GetStringColumnValue(dr["fchrFieldName"]));
                            if (!mtch.Success || Tools.GetBoolSysPara(mtch.Value))
                            {
                                // Each column adds "name LIKE '%key%'", joined with OR, and quotes
                                // in the key are doubled. For example, columns a and b with key k
                                // give " a LIKE '%k%' OR  b LIKE '%k%'".
                                filterString += string.Format("{0} {1} LIKE '%{2}%'", filterString == string.Empty ? "" : " OR ", Tools.GetStringColumnValue(dr["fchrFieldName"]), strWhere.Replace("'", "''"));
                            }
                        }
                    }

                    // The filter is placed before a trailing ORDER BY so ordering stays last: "…
                    // WHERE x=1 ORDER BY a" becomes "… WHERE x=1  AND (…) ORDER BY a". Without a
                    // WHERE, one is appended.
                    if (this.customSQL.ToLower().Contains("where"))
                    {
                        if (this.customSQL.ToLower().Contains("order by"))
                        {
                            int starts = this.customSQL.ToLower().LastIndexOf("order by");
                            sqlResult = string.Format("{0} AND ({1}) {2}", this.customSQL.Substring(0, starts), filterString, this.customSQL.Substring(starts));
                        }
                        else
                        {
                            sqlResult = string.Format("{0} AND ({1})", this.customSQL, filterString);
                        }
                    }
                    else
                    {
                        sqlResult = string.Format("{0} Where ({1})", this.customSQL, filterString);
                    }
                    return sqlResult;
                }
                else
                {
                    return this.customSQL;
                }
            }
            catch (Exception ex)
            {
                // On any error the unfiltered custom SQL is returned, so the search runs without
                // the key.
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.AddWhereToSQL {0}", ex.Message));
                return this.customSQL;
            }

        }

        private DataSet dsSelected;
        private FlowLayoutPanel flowLayoutPanelFoot;
        /// <summary>
        /// Default true.
        /// </summary>
        private bool selectedGridBound = false;
        private string gridEnterFocusButtonName;
        private bool gridEnterAutoClick = true;

        /// <summary>
        /// 从数据看参照里将图形树信息显示在treeView上
        /// </summary>
        private void BuildTree()
        {
            // Reads its own copy of the template file instead of templateDocument, and takes the
            // AssignValue element that SetResult later reads on OK.
            XmlDocument xmlDoc = new XmlDocument();
            string referTemplate = "";
            string tableCaption = "";
            try
            {
                string docPath = SysPara.GetSysPara("DataPath") + @"\xml\Refer\" + TemplateID + ".xml";
                xmlDoc.Load(docPath);
                Tools.ApplyXmlResource(xmlDoc, Tools.GetResFile(docPath, new CultureInfo(SysPara.GetString("UICultureName"))));
                referTemplate = xmlDoc.DocumentElement.GetAttribute("DataSourceLink");
                tableCaption = xmlDoc.DocumentElement.GetAttribute("Caption");
                this.xeAssignValue = (XmlElement)xmlDoc.DocumentElement.SelectSingleNode("AssignValue");
            }
            catch (XmlException ex)
            {
                RetailMessageBox.ShowExclamation(UFIDA_Retail_Components.RES_STR_INFO_0247 + ex.Message);
                return;
            }

            //get data source and basic dataset	
            DataSet dsSource = new DataSet();

            XmlDocument doc = new XmlDocument();
            doc.LoadXml("<Data/>");
            doc.DocumentElement.SetAttribute("TemplateName", referTemplate);
            // Asks for up to 10000 rows on page 1, so the tree holds at most that many categories.
            // A non-empty execValue returns before the tree is cleared.
            doc.DocumentElement.SetAttribute("PageSize", "10000");
            doc.DocumentElement.SetAttribute("PageIndex", "1");
            string execValue;
            SQLSource objDA = new SQLSource(SysPara.GetSysPara("SysConn").ToString());
            objDA.GetReferData(doc.DocumentElement.OuterXml, dsSource, out execValue);
            if (!string.IsNullOrEmpty(execValue))
            {
                return;
            }

            tvTree.Nodes.Clear();
            // Add the captionNode
            TreeNode currentNode = new TreeNode(tableCaption);
            tvTree.Nodes.Add(currentNode);

            // The column names for ID, number, name and level come from AssignValue entries of
            // those Types; a missing entry gives "" and that column is skipped.
            string mainID = this.GetTemplateAttributeName(this.TemplateID, "TypeID");
            string mainNo = this.GetTemplateAttributeName(this.TemplateID, "TypeNo");
            string mainValue = this.GetTemplateAttributeName(this.TemplateID, "TypeName");
            string mainLevel = this.GetTemplateAttributeName(this.TemplateID, "TypeLevel");
            //fill the tree view
            foreach (DataRow dr in dsSource.Tables[ApplicationConstraints.DetailTableName].Rows)
            {
                // Name holds the row's ID, which treeView1_AfterSelect turns into a condition, and
                // Tag holds the DataRow the result getters read.
                TreeNode node = new TreeNode();
                if (dsSource.Tables[ApplicationConstraints.DetailTableName].Columns.Contains(mainID))
                {
                    node.Name = Tools.GetStringColumnValue(dr[mainID]);
                } 
                if (dsSource.Tables[ApplicationConstraints.DetailTableName].Columns.Contains(mainValue))
                {
                    node.Text = Tools.GetStringColumnValue(dr[mainValue]);
                } 
                node.Tag = dr;
                // Rows must arrive in depth-first order. A level-1 row goes under the caption node
                // and becomes the attach point for the rows that follow.
                if (dsSource.Tables[ApplicationConstraints.DetailTableName].Columns.Contains(mainLevel)
                    &&Tools.GetIntColumnValue(dr[mainLevel]) == 1)
                {
                    this.tvTree.Nodes[0].Nodes.Add(node);
                    currentNode = node;
                    continue;
                }
                // Walks up from the last added node to the nearest one whose level is exactly one
                // less. For example, levels 1,2,3,2 as A,B,C,D put B under A and C under B, while
                // D climbs from C past B to A. A row that finds no such node reaches the caption
                // node, whose Tag is null, and is not added.
                while (currentNode != null && currentNode.Tag != null
                    && Tools.GetIntColumnValue((currentNode.Tag as System.Data.DataRow)[mainLevel]) > 0)
                {
                    if (Tools.GetIntColumnValue((currentNode.Tag as System.Data.DataRow)[mainLevel])
                        == Tools.GetIntColumnValue((node.Tag as System.Data.DataRow)[mainLevel]) - 1)
                    {
                        currentNode.Nodes.Add(node);
                        currentNode = node;
                        break;
                    }
                    else
                    {
                        currentNode = currentNode.Parent;
                        continue;
                    }
                }
            }
            #region 打开分组
            // Both images are read from files; the first added becomes the normal image and the
            // second the selected image.
            tvTree.ImageList = new ImageList();
            tvTree.ImageList.Images.Add(Image.FromFile(System.IO.Path.Combine(UFIDA.Retail.Common.AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, ICO_FILE_FENZU + ".ico")));
            tvTree.ImageList.Images.Add(Image.FromFile(System.IO.Path.Combine(UFIDA.Retail.Common.AppConfig.Instance.RootDirectory, ApplicationConstraints.ImageDirectory, ICO_FILE_DAKAI + ".ico")));


            this.tvTree.ImageIndex = 0;
            this.tvTree.SelectedImageIndex = 1;
            #endregion
            // CheckBoxes is switched on after the nodes exist; the tree opens with the caption
            // node expanded and selected.
            tvTree.Nodes[0].Expand();
            this.tvTree.SelectedNode = this.tvTree.Nodes[0];
            this.tvTree.CheckBoxes = true;

        }

        /// <summary>
        /// 获取分类参照模板的属性名称
        /// </summary>
        /// <param name="strTemplateID">模板编号</param>
        /// <param name="strType">TypeID,TypeNo,TypeName</param>
        /// <returns></returns>
        private string GetTemplateAttributeName(string strTemplateID, string strType)
        {
            // Reloads and localizes the template file on every call. The last AssignValue entry
            // whose Type matches (ignoring letter case) wins, and no match returns "".
            string strResultName = string.Empty;
            XmlDocument loTemplateDocument = new XmlDocument();
            string docPath = SysPara.GetSysPara("DataPath") + @"\xml\Refer\" + strTemplateID + ".xml";
            loTemplateDocument.Load(docPath);
            Tools.ApplyXmlResource(loTemplateDocument, Tools.GetResFile(docPath, new CultureInfo(SysPara.GetString("UICultureName"))));

            XmlElement loAssignValue = (XmlElement)loTemplateDocument.DocumentElement.SelectSingleNode("AssignValue");

            string loNodeValue;
            foreach (XmlElement loXEIterator in loAssignValue.ChildNodes)
            {
                loNodeValue = loXEIterator.GetAttribute("Value").ToString();
                if (loXEIterator.GetAttribute("Type").ToLower() == strType.ToLower())
                {
                    strResultName = loNodeValue;
                }
            }

            return strResultName;
        }

        private void treeView1_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Selecting the caption node removes the category filter.
            if (this.tvTree.SelectedNode.Equals(this.tvTree.Nodes[0]))
            {
                this.TypeCondition = "";
            }
            else
            {
                // The Condition entry's text has every occurrence of the TypeID column name
                // replaced by the quoted node Name. For example, column "@ID", Condition "ClassID
                // = @ID" and node "12" give "ClassID = '12'".
                string strTypeIDName = this.GetTemplateAttributeName(this.TemplateID, "TypeID");
                this.TypeCondition = this.GetTemplateAttributeName(this.TemplateID, "Condition");
                string strTypeID = "'" + tvTree.SelectedNode.Name + "'";
                this.TypeCondition = this.TypeCondition.Replace(strTypeIDName, strTypeID);
            }
            //以下解决依据焦点高亮问题
            this.tvTree.Focus();
        }

        ///<summary>
        /// 获取指定的属性
        ///</summary>
        private string getFieldValue(DataRow drData, string strFieldName)
        {
            try
            {
                string strResult = string.Empty;
                // Only a single column name is read; a comma-separated list returns "". A missing
                // column throws, which is logged and gives "".
                string[] arrFields = strFieldName.Split(new string[] { REF_FILE_SPLITE }, StringSplitOptions.RemoveEmptyEntries);

                if (arrFields.Length == 1)
                {
                    strResult = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                return strResult;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.getFieldValue: {0}", ex.Message));
                return string.Empty;
            }
        }
        ///<summary>
        /// 获取指定的属性
        ///</summary>
        private string getFieldValueSpecial(DataRow drData, string strFieldName)
        {
            try
            {
                // A single name is read directly. Several names are joined with " - ", each kept
                // only if it is a row column and has a Grid/Field entry in the template that is
                // neither marked Hidden nor hidden by UltraGridQuery. For example, "No,Name" gives
                // "A01 - Apple".
                string strResult = string.Empty;
                XmlDocument doc = new XmlDocument();
                string docPath = SysPara.GetSysPara("DataPath") + @"\xml\Refer\" + TemplateID + ".xml";
                string[] arrFields = strFieldName.Split(new string[] { REF_FILE_SPLITE }, StringSplitOptions.RemoveEmptyEntries);

                if (arrFields.Length == 1)
                {
                    strResult = Tools.GetStringColumnValue(drData[strFieldName]);
                }
                else
                {
                    doc.Load(docPath);
                    Tools.ApplyXmlResource(doc, Tools.GetResFile(docPath, new CultureInfo(SysPara.GetString("UICultureName"))));
                    //将多个字段以‘ - ’符号分隔进行拼接
                    foreach (string str in arrFields)
                    {
                        if (drData.Table.Columns.Contains(str))
                        {
                            XmlElement element = (XmlElement)doc.DocumentElement.SelectSingleNode(string.Format("Grid/Field[@MappingName='{0}']", str));
                            //字段不存在时跳过
                            if (element == null)
                                continue;
                            if (Tools.GetBoolAttribute(element, "Hidden"))
                                continue;
                            UltraGridQuery query = new UltraGridQuery();
                            if (query.IsFieldHidden(element))
                                continue;
                            if (strResult == string.Empty)
                            {
                                strResult = Tools.GetStringColumnValue(drData[str]);
                            }
                            else
                            {
                                strResult = strResult + DISPLAY_SPLITE + Tools.GetStringColumnValue(drData[str]);
                            }
                        }
                    }
                }
                return strResult;
            }
            catch (Exception ex)
            {
                Logger.WriteLine(string.Format("UFIDA.Retail.Components.frmSelect.getFieldValueSpecial: {0}", ex.Message));
                return string.Empty;
            }
        }

        void ApplyUIText()
        {
            // Resource strings replace the button texts set in InitializeComponent.
            this.btnOK.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmBatchModify_btnOk_Text;
            this.btnExit.Text = UFIDA_Retail_Components.RES_STR_CONTROL_frmBatchModify_btnCancel_Text;
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only managed components are released when disposing; the base form handles the rest.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.tvTree = new System.Windows.Forms.TreeView();
            this.panel1 = new System.Windows.Forms.Panel();
            this.btnExit = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // tvTree
            // 
            this.tvTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tvTree.Location = new System.Drawing.Point(0, 0);
            this.tvTree.Name = "tvTree";
            this.tvTree.Size = new System.Drawing.Size(594, 455);
            this.tvTree.TabIndex = 0;
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnExit);
            this.panel1.Controls.Add(this.btnOK);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 397);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(594, 58);
            this.panel1.TabIndex = 1;
            // 
            // btnExit
            // 
            this.btnExit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnExit.Image = global::UFIDA.Retail.Components.Properties.Resources.btnExit;
            this.btnExit.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.btnExit.Location = new System.Drawing.Point(475, 17);
            this.btnExit.Name = "btnExit";
            this.btnExit.Size = new System.Drawing.Size(100, 28);
            this.btnExit.TabIndex = 1;
            this.btnExit.Text = "退出(&X)";
            this.btnExit.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
            // 
            // btnOK
            // 
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnOK.Image = global::UFIDA.Retail.Components.Properties.Resources.btnOK;
            this.btnOK.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.btnOK.Location = new System.Drawing.Point(364, 17);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 28);
            this.btnOK.TabIndex = 0;
            this.btnOK.Text = "确定(&O)";
            this.btnOK.TextAlign = System.Drawing.ContentAlignment.BottomRight;
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // frmItemType
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(594, 455);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.tvTree);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmItemType";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "参照查询";
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion
	}
}
