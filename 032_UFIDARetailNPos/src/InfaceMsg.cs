/*
 * Provides a dialog that adds, edits or deletes one device-interface entry in the application's
 * XML configuration file. The caller sets OperateMsg to "Add", "Update" or "Delete", sets
 * InterfaceMsg to the entry kind, and fills BaseMsg, all before showing the form. The Load handler
 * then arranges the controls for that mode and, for edit and delete, lists the existing names from
 * the BaseMsg table. Each file operation reloads the configuration into the shared XmlDocument,
 * walks root → npos → DeviceConfig → entries, changes the tree and saves it back. After a
 * successful change, the button handler re-enables every cash drawer in the device configuration
 * and closes the form.
 */
namespace UFIDA.Retail.NPos
{
	using System;
	using System.ComponentModel;
	using System.Data;
	using System.Drawing;
	using System.Windows.Forms;
	using System.IO;
	using System.Xml;
	using UFIDA.Retail.Common;
	using System.Globalization;

	public class InfaceMsg : System.Windows.Forms.Form
	{
		internal System.Windows.Forms.Label Label5;
		internal System.Windows.Forms.Label Label2;
		internal System.Windows.Forms.Label Label1;
		private System.Windows.Forms.Button Set_but;
		/// <summary>
		/// Holds the assembly for the entry; it is written to, and read back from, the entry's
		/// "assembly" child element.
		/// </summary>
		internal System.Windows.Forms.TextBox FittingsName_Txt;
		/// <summary>
		/// Holds the interface type for the entry; it is written to, and read back from, the
		/// entry's "type" child element.
		/// </summary>
		internal System.Windows.Forms.TextBox InterfaceName_Txt;
		/// <summary>
		/// Holds the entry name for Add, and the edited name for Update. It sits almost exactly
		/// over Name_cob, so the code shows only one of the two at a time.
		/// </summary>
		internal System.Windows.Forms.TextBox Name_Txt;
		/// <summary>
		/// Drop-down list of existing entry names, used in Update and Delete modes. In Update mode
		/// it is replaced by Name_Txt once a name is picked.
		/// </summary>
		private System.Windows.Forms.ComboBox Name_cob;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.TextBox UIInterfaceName_Txt;
		private System.Windows.Forms.TextBox UIFittingsName_Txt;
		/// <summary>
		/// Supplies the name lists for the drop-down. Load reads the table named by InterfaceMsg
		/// and its "name" column.
		/// </summary>
		private System.Data.DataSet _BaseMsg = new DataSet();
		private System.ComponentModel.Container components = null;
		/// <summary>
		/// Mode selector compared against the literals "Add", "Update" and "Delete". Any other
		/// value leaves the designer layout, and a click then does nothing but set ChangeMessage.
		/// </summary>
		private string _OperateMsg;
		/// <summary>
		/// Names three things at once: the element created for each entry under DeviceConfig, the
		/// DataSet table read at load, and the element name matched when editing or deleting.
		/// </summary>
		private string _InterfaceMsg;
		/// <summary>
		/// Reset to false on load and set to true at the start of every button click, so callers
		/// can read it through ChangeMessage after the dialog closes.
		/// </summary>
		private bool _ChangeMessage;
		private string _FilePathName;
		private System.Windows.Forms.Label label6;
		/// <summary>
		/// In Update mode, shows the original name of the selected entry. UpdateCrunode uses its
		/// text to find the node to replace, and the click handler compares it with Name_Txt to
		/// decide whether a duplicate check is needed.
		/// </summary>
		private System.Windows.Forms.Label Name_Lab;
		/// <summary>
		/// Path.Combine returns its second argument unchanged when that argument is rooted. So when
		/// the runtime reports the configuration file as a full path, this is simply that path;
		/// otherwise it is resolved against the base directory.
		/// </summary>
		private string _ConfigFilePath_Str_Dim = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
		/// <summary>
		/// When checked, the saved entry gets enabled "true", and every other entry of the same
		/// kind is set to "false" first. At most one entry of a kind is left enabled by this form.
		/// </summary>
		private System.Windows.Forms.CheckBox Enabled_Chk;
		/// <summary>
		/// Shared by CheckOverlap, AddCrunode, UpdateCrunode and DelCrunode. Each of them reloads
		/// it from disk before use, so no state carries over between calls except what the Delete
		/// branch saves again afterwards.
		/// </summary>
		private System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

		public InfaceMsg()
		{
			//
			// Windows 窗体设计器支持所必需的
			//
			InitializeComponent();
			// Runs after InitializeComponent so that the resource strings replace the designer's
			// label texts rather than being overwritten by them.
			ApplyUIText();
			// With no resolver, loading does not fetch external DTDs or entities referenced by the
			// configuration file.
			doc.XmlResolver = null;
		}

		/// <summary> 
		/// 清理所有正在使用的资源。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only a managed dispose releases the designer container. The base call always runs so
			// the form's own handle is released in both paths.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.FittingsName_Txt = new System.Windows.Forms.TextBox();
			this.InterfaceName_Txt = new System.Windows.Forms.TextBox();
			this.Label5 = new System.Windows.Forms.Label();
			this.Label2 = new System.Windows.Forms.Label();
			this.Label1 = new System.Windows.Forms.Label();
			this.Name_Txt = new System.Windows.Forms.TextBox();
			this.Set_but = new System.Windows.Forms.Button();
			this.Name_cob = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.UIInterfaceName_Txt = new System.Windows.Forms.TextBox();
			this.UIFittingsName_Txt = new System.Windows.Forms.TextBox();
			this.label6 = new System.Windows.Forms.Label();
			this.Name_Lab = new System.Windows.Forms.Label();
			this.Enabled_Chk = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// FittingsName_Txt
			// 
			this.FittingsName_Txt.Location = new System.Drawing.Point(104, 82);
			this.FittingsName_Txt.Name = "FittingsName_Txt";
			this.FittingsName_Txt.Size = new System.Drawing.Size(200, 21);
			this.FittingsName_Txt.TabIndex = 2;
			this.FittingsName_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.FittingsName_Txt_KeyPress);
			// 
			// InterfaceName_Txt
			// 
			this.InterfaceName_Txt.Location = new System.Drawing.Point(104, 58);
			this.InterfaceName_Txt.Name = "InterfaceName_Txt";
			this.InterfaceName_Txt.Size = new System.Drawing.Size(200, 21);
			this.InterfaceName_Txt.TabIndex = 1;
			this.InterfaceName_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.InterfaceName_Txt_KeyPress);
			// 
			// Label5
			// 
			this.Label5.AutoSize = true;
			this.Label5.Location = new System.Drawing.Point(8, 82);
			this.Label5.Name = "Label5";
			this.Label5.Size = new System.Drawing.Size(101, 12);
			this.Label5.TabIndex = 47;
			this.Label5.Text = "装 配 件 名 称：";
			// 
			// Label2
			// 
			this.Label2.AutoSize = true;
			this.Label2.Location = new System.Drawing.Point(8, 58);
			this.Label2.Name = "Label2";
			this.Label2.Size = new System.Drawing.Size(101, 12);
			this.Label2.TabIndex = 46;
			this.Label2.Text = "接  口  类  名：";
			// 
			// Label1
			// 
			this.Label1.AutoSize = true;
			this.Label1.Location = new System.Drawing.Point(8, 34);
			this.Label1.Name = "Label1";
			this.Label1.Size = new System.Drawing.Size(101, 12);
			this.Label1.TabIndex = 51;
			this.Label1.Text = "名          称：";
			// 
			// Name_Txt
			// 
			this.Name_Txt.Location = new System.Drawing.Point(104, 32);
			this.Name_Txt.Name = "Name_Txt";
			this.Name_Txt.Size = new System.Drawing.Size(200, 21);
			this.Name_Txt.TabIndex = 0;
			this.Name_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Name_Txt_KeyPress);
			// 
			// Set_but
			// 
			this.Set_but.Location = new System.Drawing.Point(224, 160);
			this.Set_but.Name = "Set_but";
			this.Set_but.Size = new System.Drawing.Size(80, 25);
			this.Set_but.TabIndex = 4;
			this.Set_but.Click += new System.EventHandler(this.Set_but_Click);
			// 
			// Name_cob
			// 
			this.Name_cob.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.Name_cob.Location = new System.Drawing.Point(104, 31);
			this.Name_cob.Name = "Name_cob";
			this.Name_cob.Size = new System.Drawing.Size(200, 20);
			this.Name_cob.TabIndex = 52;
			this.Name_cob.SelectedIndexChanged += new System.EventHandler(this.Name_cob_SelectedIndexChanged);
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(8, 106);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(101, 12);
			this.label3.TabIndex = 53;
			this.label3.Text = "界面接口类名称：";
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Location = new System.Drawing.Point(8, 130);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(101, 12);
			this.label4.TabIndex = 54;
			this.label4.Text = "界面装配件名称：";
			// 
			// UIInterfaceName_Txt
			// 
			this.UIInterfaceName_Txt.Location = new System.Drawing.Point(104, 106);
			this.UIInterfaceName_Txt.Name = "UIInterfaceName_Txt";
			this.UIInterfaceName_Txt.Size = new System.Drawing.Size(200, 21);
			this.UIInterfaceName_Txt.TabIndex = 55;
			this.UIInterfaceName_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.UIInterfaceName_Txt_KeyPress);
			// 
			// UIFittingsName_Txt
			// 
			this.UIFittingsName_Txt.Location = new System.Drawing.Point(104, 130);
			this.UIFittingsName_Txt.Name = "UIFittingsName_Txt";
			this.UIFittingsName_Txt.Size = new System.Drawing.Size(200, 21);
			this.UIFittingsName_Txt.TabIndex = 56;
			this.UIFittingsName_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.UIFittingsName_Txt_KeyPress);
			// 
			// label6
			// 
			this.label6.AutoSize = true;
			this.label6.Location = new System.Drawing.Point(8, 8);
			this.label6.Name = "label6";
			this.label6.Size = new System.Drawing.Size(101, 12);
			this.label6.TabIndex = 57;
			this.label6.Text = "原    名    称：";
			// 
			// Name_Lab
			// 
			this.Name_Lab.AutoSize = true;
			this.Name_Lab.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
			this.Name_Lab.ForeColor = System.Drawing.Color.Red;
			this.Name_Lab.Location = new System.Drawing.Point(104, 8);
			this.Name_Lab.Name = "Name_Lab";
			this.Name_Lab.Size = new System.Drawing.Size(0, 14);
			this.Name_Lab.TabIndex = 58;
			// 
			// Enabled_Chk
			// 
			this.Enabled_Chk.Font = new System.Drawing.Font("宋体", 10.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(134)));
			this.Enabled_Chk.Location = new System.Drawing.Point(8, 160);
			this.Enabled_Chk.Name = "Enabled_Chk";
			this.Enabled_Chk.Size = new System.Drawing.Size(144, 23);
			this.Enabled_Chk.TabIndex = 59;
			this.Enabled_Chk.Text = "设置为选定状态";
			// 
			// InfaceMsg
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.ClientSize = new System.Drawing.Size(312, 189);
			this.Controls.Add(this.Enabled_Chk);
			this.Controls.Add(this.Name_Lab);
			this.Controls.Add(this.UIFittingsName_Txt);
			this.Controls.Add(this.UIInterfaceName_Txt);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.FittingsName_Txt);
			this.Controls.Add(this.InterfaceName_Txt);
			this.Controls.Add(this.Label5);
			this.Controls.Add(this.Label2);
			this.Controls.Add(this.label6);
			this.Controls.Add(this.Name_cob);
			this.Controls.Add(this.Set_but);
			this.Controls.Add(this.Name_Txt);
			this.Controls.Add(this.Label1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "InfaceMsg";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "接口信息设置";
			this.Load += new System.EventHandler(this.InfaceMsg_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
        /// <summary>
        /// Enter (character 13) moves focus from the name to the interface type field and selects
        /// its text. The same chain continues: type, assembly, UI type, UI assembly, then the
        /// button.
        /// </summary>
        private void Name_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                InterfaceName_Txt.SelectionStart = 0;
                InterfaceName_Txt.SelectionLength = InterfaceName_Txt.Text.Length;
                InterfaceName_Txt.Focus();
            }
        }

        private void InterfaceName_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                FittingsName_Txt.SelectionStart = 0;
                FittingsName_Txt.SelectionLength = FittingsName_Txt.Text.Length;
                FittingsName_Txt.Focus();
            }
        }

        private void FittingsName_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                UIInterfaceName_Txt.SelectionStart = 0;
                UIInterfaceName_Txt.SelectionLength = UIInterfaceName_Txt.Text.Length;
                UIInterfaceName_Txt.Focus();
            }
        }

        /// <summary>
        /// Moves focus straight to the action button when the checkbox state changes.
        /// </summary>
        private void Setting_Chk_CheckedChanged(object sender, System.EventArgs e)
        {
            Set_but.Focus();
        }

        /// <summary>
        /// Arranges the controls for the mode in OperateMsg. In Update and Delete it also fills the
        /// drop-down from BaseMsg, so BaseMsg and InterfaceMsg must be set before the form is
        /// shown.
        /// </summary>
        private void InfaceMsg_Load(object sender, System.EventArgs e)
        {
            try
            {
                // Starts each showing of the dialog as unchanged. Only a click on the action
                // button sets the flag.
                _ChangeMessage = false;
                System.Data.DataTable myDataTable = new DataTable();
                switch (_OperateMsg)
                {
                    // Add mode uses the free-text name box and hides the original-name caption,
                    // because there is no existing entry yet.
                    case "Add":
                        Set_but.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0003;
                        Name_cob.Visible = false;
                        Name_Txt.Visible = true;
                        Name_Lab.Visible = false;
                        label6.Visible = false;
                        Label2.Visible = true;
                        label3.Visible = true;
                        label4.Visible = true;
                        Label5.Visible = true;
                        break;
                    // Update mode starts on the drop-down with the button disabled.
                    // Name_cob_SelectedIndexChanged fills the fields, swaps the drop-down for the
                    // text box and enables the button.
                    case "Update":
                        {
                            Name_Txt.Visible = false;
                            Name_cob.Visible = true;
                            Name_Lab.Visible = true;
                            label6.Visible = true;
                            Label2.Visible = true;
                            label3.Visible = true;
                            label4.Visible = true;
                            Label5.Visible = true;
                            Set_but.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0003;
                            Set_but.Enabled = false;
                            // DataTableCollection returns null for an unknown table name, so a
                            // missing table makes the loop below throw, and the catch shows
                            // message 0005.
                            myDataTable = _BaseMsg.Tables[_InterfaceMsg];
                            Name_cob.Items.Clear();
                            foreach (DataRow myrow in myDataTable.Rows)
                            {
                                // The cast throws if a row's name is DBNull, which also ends in
                                // the catch below, leaving the list partly filled.
                                Name_cob.Items.Add((string)myrow["name"]);
                            }
                            break;
                        }
                    // Delete mode needs only the name drop-down and the button. Every other field,
                    // label and the checkbox are hidden.
                    case "Delete":
                        {
                            Name_Txt.Visible = false;
                            Name_cob.Visible = true;
                            InterfaceName_Txt.Visible = false;
                            FittingsName_Txt.Visible = false;
                            UIInterfaceName_Txt.Visible = false;
                            UIFittingsName_Txt.Visible = false;
                            Name_Lab.Visible = false;
                            label6.Visible = false;
                            Label2.Visible = false;
                            label3.Visible = false;
                            label4.Visible = false;
                            Label5.Visible = false;
                            Enabled_Chk.Visible = false;
                            Set_but.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0004;
                            // Stays disabled until a name is chosen. The selection handler enables
                            // it in every mode.
                            Set_but.Enabled = false;
                            myDataTable = _BaseMsg.Tables[_InterfaceMsg];
                            Name_cob.Items.Clear();
                            foreach (DataRow myrow in myDataTable.Rows)
                            {
                                Name_cob.Items.Add((string)myrow["name"]);
                            }
                            break;
                        }
                }
            }
            catch
            {
                // Any failure while arranging the form is reported with a warning, and the dialog
                // stays open in whatever state it reached.
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0005, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }

        }

        /// <summary>
        /// Returns true when the text in Name_Txt equals the "name" child of any entry under
        /// DeviceConfig. It checks every entry kind, not only the one in InterfaceMsg, and skips
        /// the "explain" element. For example, with entries A and B under DeviceConfig and Name_Txt
        /// "B", it returns true after reaching B.
        /// </summary>
        private bool CheckOverlap()
        {
            bool Exist = false;
            // The load sits outside the try, so a missing or malformed file throws to
            // Set_but_Click, whose catch shows message 0005.
            doc.Load(_ConfigFilePath_Str_Dim);
            // Passes the loaded document and the resource file that Tools.GetResFile picks for the
            // configuration path and the culture named by the UICultureName setting. The same call
            // follows every load in this form.
            Tools.ApplyXmlResource(doc, Tools.GetResFile(_ConfigFilePath_Str_Dim, new CultureInfo(SysPara.GetString("UICultureName"))));
            XmlNode MainDirectory_Tree = doc.DocumentElement;
            string Name;
            try
            {
                //这一段是用来遍历Xml的根节点下的值 用IEnumerator枚举数据集的信息
                foreach (XmlNode MainDirectory_Nods in MainDirectory_Tree)
                {
                    Name = MainDirectory_Nods.Name;
                    // Only the npos child of the root is searched, and within it only DeviceConfig
                    // children.
                    if (Name == "npos")
                    {
                        MainDirectory_Tree = MainDirectory_Nods;

                        foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                        {
                            Name = DeviceMsg_Nods.Name;
                            if (Name == "DeviceConfig")
                            {
                                foreach (XmlNode DirectoryList_Nods in DeviceMsg_Nods)
                                {
                                    Name = DirectoryList_Nods.Name;

                                    // Skips the "explain" child; every other child of DeviceConfig
                                    // is treated as an entry with a "name" element.
                                    if (Name != "explain")
                                    {
                                        foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                        {
                                            Name = DirectoryMsg_Nods.Name;
                                            // The comparison is an exact, case-sensitive string
                                            // match against the whole inner text.
                                            if (Name == "name" && DirectoryMsg_Nods.InnerText == Name_Txt.Text)
                                            {
                                                Exist = true;
                                                break;
                                            }
                                        }
                                    }

                                    // Stops the scan of DeviceConfig entries once a match is
                                    // found. The outer check below then leaves the root loop too.
                                    if (Exist == true)
                                        break;
                                }
                            }
                        }
                    }
                    if (Exist == true)
                        break;
                }


                return Exist;
            }
            catch
            {
                // On a failure while scanning, shows message 0007 and returns whatever the flag
                // held at that point.
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0007, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                return Exist;
            }
        }

        /// <summary>
        /// Appends one new entry element named InterfaceMsg under each DeviceConfig, then saves the
        /// file. It catches its own errors, showing message 0009, and never throws, so the caller's
        /// next steps run either way. The FilePathName argument is not read; the field path is used
        /// instead.
        /// </summary>
        private void AddCrunode(string FilePathName, string InterfaceMsg)
        {
            try
            {
                // A missing file is turned into an exception so the catch below reports it and
                // nothing is saved.
                if (!File.Exists(_ConfigFilePath_Str_Dim))
                {
                    throw new FileNotFoundException(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0008);
                }

                doc.Load(_ConfigFilePath_Str_Dim);

                Tools.ApplyXmlResource(doc, Tools.GetResFile(_ConfigFilePath_Str_Dim, new CultureInfo(SysPara.GetString("UICultureName"))));
                XmlNode MainDirectory_Tree = doc.DocumentElement;
                string Name;
                //这一段是用来遍历Xml的根节点下的值 用IEnumerator枚举数据集的信息
                //判断XML文件里是否存入了已设置为选定状态的信息
                if (Enabled_Chk.Checked == true)
                {
                    // First pass, run only when the checkbox is ticked: it sets "enabled" to
                    // "false" on every existing entry of this kind, so the new entry can be the
                    // only enabled one.
                    foreach (XmlNode MainDirectory_Nods in doc.DocumentElement)
                    {
                        Name = MainDirectory_Nods.Name;
                        if (Name == "npos")
                        {
                            MainDirectory_Tree = MainDirectory_Nods;

                            foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                            {
                                Name = DeviceMsg_Nods.Name;
                                if (Name == "DeviceConfig")
                                {
                                    foreach (XmlNode DirectoryList_Nods in DeviceMsg_Nods)
                                    {
                                        Name = DirectoryList_Nods.Name;
                                        // Only entries whose element name equals InterfaceMsg are
                                        // cleared; other kinds keep their enabled value.
                                        if (Name == InterfaceMsg)
                                        {
                                            foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                            {
                                                Name = DirectoryMsg_Nods.Name;
                                                if (Name == "enabled")
                                                {
                                                    DirectoryMsg_Nods.InnerText = "false";
                                                }
                                            }
                                        }

                                    }

                                }
                            }
                        }
                    }
                }


                //进行数据的存储
                foreach (XmlNode MainDirectory_Nods in doc.DocumentElement)
                {
                    Name = MainDirectory_Nods.Name;
                    if (Name == "npos")
                    {
                        MainDirectory_Tree = MainDirectory_Nods;

                        foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                        {
                            Name = DeviceMsg_Nods.Name;
                            if (Name == "DeviceConfig")
                            {
                                //更改DeviceMsg_Nods下的DataList_Nods【新增】
                                MainDirectory_Tree = DeviceMsg_Nods;
                                // Appending to DeviceConfig does not change the npos child list
                                // being enumerated, so the outer loops keep working.
                                XmlElement DataList_node = doc.CreateElement(InterfaceMsg);
                                MainDirectory_Tree.AppendChild(DataList_node);
                                // The element just appended is the last child, so this node is the
                                // new entry that the fields below are added to.
                                XmlNode DataList_Nods = MainDirectory_Tree.LastChild;


                                XmlElement name = doc.CreateElement("name");
                                DataList_Nods.AppendChild(name);
                                name.InnerText = this.Name_Txt.Text;


                                XmlElement type = doc.CreateElement("type");
                                DataList_Nods.AppendChild(type);
                                type.InnerText = this.InterfaceName_Txt.Text;


                                XmlElement assembly = doc.CreateElement("assembly");
                                DataList_Nods.AppendChild(assembly);
                                assembly.InnerText = this.FittingsName_Txt.Text;


                                XmlElement attributetype = doc.CreateElement("attributetype");
                                DataList_Nods.AppendChild(attributetype);
                                attributetype.InnerText = this.UIInterfaceName_Txt.Text;


                                XmlElement attributeassembly = doc.CreateElement("attributeassembly");
                                DataList_Nods.AppendChild(attributeassembly);
                                attributeassembly.InnerText = this.UIFittingsName_Txt.Text;


                                // Written as lowercase "true" or "false". The reader in
                                // Name_cob_SelectedIndexChanged accepts "true" and "True".
                                XmlElement enabled = doc.CreateElement("enabled");
                                DataList_Nods.AppendChild(enabled);
                                if (Enabled_Chk.Checked == true)
                                {
                                    enabled.InnerText = "true";
                                }
                                else
                                {
                                    enabled.InnerText = "false";
                                }

                            }
                        }
                    }
                }

                // Saving writes the whole document back to the path it was read from, after the
                // resource step.
                doc.Save(_ConfigFilePath_Str_Dim);
            }
            catch
            {
                // Any failure is shown as message 0009 and the file is not saved.
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0009, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }


        }

        /// <summary>
        /// Removes the entry whose name matches Name_Lab, renames its side file, clears other
        /// enabled flags if needed, and appends a rebuilt entry from the form fields. The
        /// replacement goes to the end of DeviceConfig, not back to the old position. Errors are
        /// caught and shown as message 0010. The FilePathName argument is not read.
        /// </summary>
        private void UpdateCrunode(string FilePathName, string InterfaceMsg)
        {
            try
            {
                doc.Load(_ConfigFilePath_Str_Dim);
                Tools.ApplyXmlResource(doc, Tools.GetResFile(_ConfigFilePath_Str_Dim, new CultureInfo(SysPara.GetString("UICultureName"))));
                string Name;
                XmlNode MainDirectory_Tree = doc.DocumentElement;
                // Stays empty unless the application's base directory sits directly inside a
                // folder named "bin" or "Bin".
                string m_Path = "";
                foreach (XmlNode MainDirectory_Nods in MainDirectory_Tree)
                {
                    Name = MainDirectory_Nods.Name;
                    if (Name == "npos")
                    {
                        MainDirectory_Tree = MainDirectory_Nods;

                        foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                        {
                            Name = DeviceMsg_Nods.Name;
                            if (Name == "DeviceConfig")
                            {
                                MainDirectory_Tree = DeviceMsg_Nods;
                                foreach (XmlNode DirectoryList_Nods in MainDirectory_Tree)
                                {
                                    Name = DirectoryList_Nods.Name;
                                    // Only entries of the current kind are searched for the
                                    // original name.
                                    if (Name == InterfaceMsg)
                                    {
                                        foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                        {
                                            if (DirectoryMsg_Nods.Name == "name")
                                            {
                                                Name = DirectoryMsg_Nods.InnerText;
                                                // Matches against the original name shown in
                                                // Name_Lab, not the edited name, so the old node is
                                                // found even after the user retypes the name.
                                                if (Name == Name_Lab.Text)
                                                {
                                                    // Removes the whole entry element, that is, the
                                                    // parent of the matched "name" node.
                                                    DirectoryMsg_Nods.ParentNode.ParentNode.RemoveChild(DirectoryMsg_Nods.ParentNode);
                                                    DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                                                    // DirectoryInfo.Parent drops the trailing separator
                                                    // first. For example, a base directory of
                                                    // C:\App\bin\Debug\ has parent "bin", so m_Path
                                                    // becomes C:\App.
                                                    if (dir.Parent.Name == "bin" || dir.Parent.Name == "Bin")
                                                    {
                                                        m_Path = dir.Parent.Parent.FullName;
                                                    }
                                                    // Following the example, the old name Drawer1 and
                                                    // the new name Drawer2 give C:\App\Drawer1.xml,
                                                    // which is copied to C:\App\Drawer2.xml with
                                                    // overwrite and then deleted. When m_Path is empty,
                                                    // the path starts with a bare backslash.
                                                    if (File.Exists(m_Path + @"\" + Name + @".xml"))
                                                    {
                                                        File.Copy(m_Path + @"\" + Name + @".xml", m_Path + @"\" + Name_Txt.Text + @".xml", true);
                                                        File.Delete(m_Path + @"\" + Name + @".xml");
                                                    }
                                                }
                                            }
                                        }
                                    }

                                }
                            }

                        }
                    }
                }
                //判断XML文件里是否存入了已设置为选定状态的信息
                if (Enabled_Chk.Checked == true)
                {
                    // Same clearing pass as in AddCrunode. It runs after the old entry is removed,
                    // so only the remaining entries of this kind are set to "false".
                    foreach (XmlNode MainDirectory_Nods in doc.DocumentElement)
                    {
                        Name = MainDirectory_Nods.Name;
                        if (Name == "npos")
                        {
                            MainDirectory_Tree = MainDirectory_Nods;

                            foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                            {
                                Name = DeviceMsg_Nods.Name;
                                if (Name == "DeviceConfig")
                                {
                                    foreach (XmlNode DirectoryList_Nods in DeviceMsg_Nods)
                                    {
                                        Name = DirectoryList_Nods.Name;
                                        if (Name == InterfaceMsg)
                                        {
                                            foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                            {
                                                Name = DirectoryMsg_Nods.Name;
                                                if (Name == "enabled")
                                                {
                                                    DirectoryMsg_Nods.InnerText = "false";
                                                }
                                            }
                                        }

                                    }

                                }
                            }
                        }
                    }
                }

                //进行数据的更新
                foreach (XmlNode MainDirectory_Nods in doc.DocumentElement)
                {
                    Name = MainDirectory_Nods.Name;
                    if (Name == "npos")
                    {
                        MainDirectory_Tree = MainDirectory_Nods;

                        foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                        {
                            Name = DeviceMsg_Nods.Name;
                            if (Name == "DeviceConfig")
                            {
                                //更改DeviceMsg_Nods下的DataList_Nods【新增】
                                MainDirectory_Tree = DeviceMsg_Nods;
                                // Rebuilds the entry in full from the form fields, with the same
                                // element order and values as AddCrunode.
                                XmlElement DataList_node = doc.CreateElement(InterfaceMsg);
                                MainDirectory_Tree.AppendChild(DataList_node);
                                XmlNode DataList_Nods = MainDirectory_Tree.LastChild;


                                XmlElement name = doc.CreateElement("name");
                                DataList_Nods.AppendChild(name);
                                name.InnerText = this.Name_Txt.Text;


                                XmlElement type = doc.CreateElement("type");
                                DataList_Nods.AppendChild(type);
                                type.InnerText = this.InterfaceName_Txt.Text;


                                XmlElement assembly = doc.CreateElement("assembly");
                                DataList_Nods.AppendChild(assembly);
                                assembly.InnerText = this.FittingsName_Txt.Text;


                                XmlElement attributetype = doc.CreateElement("attributetype");
                                DataList_Nods.AppendChild(attributetype);
                                attributetype.InnerText = this.UIInterfaceName_Txt.Text;


                                XmlElement attributeassembly = doc.CreateElement("attributeassembly");
                                DataList_Nods.AppendChild(attributeassembly);
                                attributeassembly.InnerText = this.UIFittingsName_Txt.Text;


                                XmlElement enabled = doc.CreateElement("enabled");
                                DataList_Nods.AppendChild(enabled);
                                if (Enabled_Chk.Checked == true)
                                {
                                    enabled.InnerText = "true";
                                }
                                else
                                {
                                    enabled.InnerText = "false";
                                }


                            }
                        }
                    }
                }
                // Saves only if every step above succeeded; otherwise the catch reports message
                // 0010 and the file on disk is unchanged.
                doc.Save(_ConfigFilePath_Str_Dim);
            }
            catch
            {
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0010, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }

        }


        /// <summary>
        /// Removes the entry of kind InterfaceMsg whose name equals the drop-down text, deletes its
        /// side file, and saves. The load and resource step sit outside the try, so a failure there
        /// throws to Set_but_Click. Errors after that are shown as message 0011.
        /// </summary>
        private void DelCrunode(string FilePathName, string InterfaceMsg)
        {

            doc.Load(_ConfigFilePath_Str_Dim);
            Tools.ApplyXmlResource(doc, Tools.GetResFile(_ConfigFilePath_Str_Dim, new CultureInfo(SysPara.GetString("UICultureName"))));
            string Name;
            string m_Path = "";
            XmlNode MainDirectory_Tree = doc.DocumentElement;
            try
            {
                //这一段是用来遍历Xml的根节点下的值 用IEnumerator枚举数据集的信息
                foreach (XmlNode MainDirectory_Nods in MainDirectory_Tree)
                {
                    Name = MainDirectory_Nods.Name;
                    if (Name == "npos")
                    {
                        MainDirectory_Tree = MainDirectory_Nods;

                        foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                        {
                            Name = DeviceMsg_Nods.Name;
                            if (Name == "DeviceConfig")
                            {
                                MainDirectory_Tree = DeviceMsg_Nods;
                                foreach (XmlNode DirectoryList_Nods in MainDirectory_Tree)
                                {
                                    Name = DirectoryList_Nods.Name;
                                    if (Name == InterfaceMsg)
                                    {
                                        foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                        {
                                            if (DirectoryMsg_Nods.Name == "name")
                                            {
                                                Name = DirectoryMsg_Nods.InnerText;
                                                // Uses the drop-down text, which in Delete mode is
                                                // the name the user selected.
                                                if (Name == this.Name_cob.Text)
                                                {
                                                    // The parent of the "name" node is the entry itself,
                                                    // so the whole entry is removed from DeviceConfig.
                                                    DirectoryMsg_Nods.ParentNode.ParentNode.RemoveChild(DirectoryMsg_Nods.ParentNode);
                                                    DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                                                    if (dir.Parent.Name == "bin" || dir.Parent.Name == "Bin")
                                                    {
                                                        m_Path = dir.Parent.Parent.FullName;
                                                    }
                                                    // Appends to m_Path, so the side file is the base
                                                    // directory's grandparent plus the name plus ".xml",
                                                    // as in the example in UpdateCrunode.
                                                    m_Path = m_Path + @"\" + Name + @".xml";
                                                    if (File.Exists(m_Path))
                                                    {
                                                        File.Delete(m_Path);
                                                    }

                                                }
                                            }

                                        }
                                    }

                                }

                            }
                        }
                    }
                }
                // Writes the document without the removed entry.
                doc.Save(_ConfigFilePath_Str_Dim);
            }
            catch
            {
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0011, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }

        }


        /// <summary>
        /// Validates and applies the chosen operation, re-enables cash drawers after a change, and
        /// closes the form. Empty-field checks return early and leave the form open. Any exception
        /// from the helpers that throw, such as a failed load in CheckOverlap or DelCrunode, is
        /// shown as message 0005.
        /// </summary>
        private void Set_but_Click(object sender, System.EventArgs e)
        {
            try
            {
                // Set before validation, so ChangeMessage reads true even when the click stops at
                // the empty-field warning.
                _ChangeMessage = true;
                bool Repeat = false;//指的是重名缓存
                switch (_OperateMsg)
                {
                    case "Add":
                        {
                            // All five text fields must be non-empty. The checkbox is optional.
                            if (Name_Txt.Text == "" || InterfaceName_Txt.Text == "" || FittingsName_Txt.Text == "" || UIInterfaceName_Txt.Text == "" || UIFittingsName_Txt.Text == "")
                            {
                                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0012, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0013, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                return;
                            }
                            else
                            {
                                // Runs against the file on disk, so names written by earlier
                                // dialogs are included in the duplicate check.
                                Repeat = CheckOverlap();
                                if (Repeat == false)
                                {
                                    AddCrunode(_ConfigFilePath_Str_Dim, _InterfaceMsg);
                                    // Sets Enabled on each configured cash drawer and calls
                                    // ResetCashDrawerConfig once per drawer. With no drawers the
                                    // loop does nothing.
                                    foreach (CashDrawerConfig myconfig in DeviceManager.getConfig(false).CashDrawers)
                                    {
                                        myconfig.Enabled = true;
                                        DeviceManager.ResetCashDrawerConfig();
                                    }
                                    MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0014, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                }
                                else
                                {
                                    MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0015, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0016, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                }

                                // The form closes after a save or after the duplicate warning. To
                                // pick another name, the dialog must be opened again.
                                this.Close();
                            }
                            break;
                        }
                    case "Update":
                        {
                            if (Name_Txt.Text == "" || InterfaceName_Txt.Text == "" || FittingsName_Txt.Text == "" || UIInterfaceName_Txt.Text == "" || UIFittingsName_Txt.Text == "")
                            {
                                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0012, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0013, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                return;
                            }
                            else
                            {
                                // When the name is unchanged, the duplicate check is skipped,
                                // because the entry's own name would always match itself.
                                if (Name_Lab.Text == Name_Txt.Text)
                                {
                                    UpdateCrunode(_ConfigFilePath_Str_Dim, _InterfaceMsg);
                                    foreach (CashDrawerConfig myconfig in DeviceManager.getConfig(false).CashDrawers)
                                    {
                                        myconfig.Enabled = true;
                                        DeviceManager.ResetCashDrawerConfig();
                                    }
                                    MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0014, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                }
                                else
                                {
                                    // A renamed entry is checked against all existing names first.
                                    // The old entry is still in the file at this point, so
                                    // renaming to a name that only differs elsewhere is still
                                    // caught.
                                    Repeat = CheckOverlap();
                                    if (Repeat == false)
                                    {
                                        UpdateCrunode(_ConfigFilePath_Str_Dim, _InterfaceMsg);
                                        foreach (CashDrawerConfig myconfig in DeviceManager.getConfig(false).CashDrawers)
                                        {
                                            myconfig.Enabled = true;
                                            DeviceManager.ResetCashDrawerConfig();
                                        }
                                        MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0014, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                    }
                                    else
                                    {
                                        MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0015, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0016, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                                    }

                                }
                                this.Close();
                            }


                            break;
                        }
                    case "Delete":
                        {
                            // Runs without any field validation, because the button is enabled
                            // only after a name is picked.
                            DelCrunode(_ConfigFilePath_Str_Dim, _InterfaceMsg);

                            #region 删除之后需要做的处理
                            // The drawer list is fetched once into a local array and then handled
                            // the same way as in Add and Update.
                            CashDrawerConfig[] myConfig = DeviceManager.getConfig(false).CashDrawers;
                            foreach (CashDrawerConfig myconfig in myConfig)
                            {
                                myconfig.Enabled = true;
                                DeviceManager.ResetCashDrawerConfig();
                            }
                            #endregion

                            // Saves the shared document a second time, in the state DelCrunode
                            // left it.
                            doc.Save(_ConfigFilePath_Str_Dim);
                            MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0014, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
                            this.Close();
                            break;
                        }
                }

            }
            catch
            {
                // Reports any exception raised while applying the operation. The form stays open.
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0005, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

        //操作状态标志
        public string OperateMsg
        {
            // Must be set before the form loads, because Load reads it to pick the layout.
            get { return _OperateMsg; }
            set { _OperateMsg = value; }
        }
        //接口信息标志
        public string InterfaceMsg
        {
            // Also used by the selection handler, which reads the property rather than the field.
            // Both hold the same value.
            get { return _InterfaceMsg; }
            set { _InterfaceMsg = value; }
        }

        /// <summary>
        /// Enter in the last field moves focus to the action button, ending the Enter-key chain.
        /// </summary>
        private void UIFittingsName_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                Set_but.Focus();
            }
        }

        private void UIInterfaceName_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                UIFittingsName_Txt.SelectionStart = 0;
                UIFittingsName_Txt.SelectionLength = UIFittingsName_Txt.Text.Length;
                UIFittingsName_Txt.Focus();
            }
        }

        /// <summary>
        /// In Update mode, loads the selected entry's fields from the file into the text boxes,
        /// keeps the original name in Name_Lab, and swaps the drop-down for the name box. In every
        /// mode it then enables the button.
        /// </summary>
        private void Name_cob_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            try
            {
                string Name;
                // Delete mode needs no field values, so it skips straight to enabling the button.
                if (_OperateMsg == "Update")
                {
                    // Records the original name before any editing. UpdateCrunode and the click
                    // handler both depend on this value.
                    this.Name_Lab.Text = this.Name_cob.Text;
                    // A local document is used here, so the shared doc field is not touched by a
                    // selection.
                    System.Xml.XmlDocument xmldocument = new XmlDocument();
                    xmldocument.XmlResolver = null;
                    xmldocument.Load(_ConfigFilePath_Str_Dim);
                    Tools.ApplyXmlResource(xmldocument, Tools.GetResFile(_ConfigFilePath_Str_Dim, new CultureInfo(SysPara.GetString("UICultureName"))));
                    XmlNode MainDirectory_Tree = xmldocument.DocumentElement;
                    foreach (XmlNode MainDirectory_Nods in MainDirectory_Tree)
                    {
                        Name = MainDirectory_Nods.Name;
                        if (Name == "npos")
                        {
                            MainDirectory_Tree = MainDirectory_Nods;
                            foreach (XmlNode DeviceMsg_Nods in MainDirectory_Tree)
                            {
                                Name = DeviceMsg_Nods.Name;
                                if (Name == "DeviceConfig")
                                {
                                    MainDirectory_Tree = DeviceMsg_Nods;
                                    foreach (XmlNode DirectoryList_Nods in MainDirectory_Tree)
                                    {
                                        Name = DirectoryList_Nods.Name;

                                        if (Name == InterfaceMsg)
                                        {

                                            foreach (XmlNode DirectoryMsg_Nods in DirectoryList_Nods)
                                            {
                                                Name = DirectoryMsg_Nods.Name;
                                                if (Name == "name")
                                                {
                                                    // Once the entry with the selected name is found,
                                                    // its children are read again in a second pass to
                                                    // fill every field.
                                                    if (DirectoryMsg_Nods.InnerText == this.Name_cob.Text)
                                                    {

                                                        // Each known child element fills one control.
                                                        // Unknown children are ignored, and a missing child
                                                        // leaves that control's earlier text in place.
                                                        foreach (XmlNode Directory_Nods in DirectoryList_Nods)
                                                        {
                                                            Name = Directory_Nods.Name;
                                                            if (Name == "name")
                                                            {
                                                                this.Name_Txt.Text = Directory_Nods.InnerText;
                                                            }
                                                            if (Name == "type")
                                                            {
                                                                this.InterfaceName_Txt.Text = Directory_Nods.InnerText;
                                                            }
                                                            if (Name == "assembly")
                                                            {
                                                                this.FittingsName_Txt.Text = Directory_Nods.InnerText;
                                                            }
                                                            if (Name == "attributetype")
                                                            {
                                                                this.UIInterfaceName_Txt.Text = Directory_Nods.InnerText;
                                                            }
                                                            if (Name == "attributeassembly")
                                                            {
                                                                this.UIFittingsName_Txt.Text = Directory_Nods.InnerText;
                                                            }
                                                            if (Name == "enabled")
                                                            {
                                                                // Only the exact strings "true" and "True" tick the
                                                                // box; any other text, including "TRUE", clears it.
                                                                if (Directory_Nods.InnerText == "True" || Directory_Nods.InnerText == "true")
                                                                {
                                                                    Enabled_Chk.Checked = true;
                                                                }
                                                                else
                                                                {
                                                                    Enabled_Chk.Checked = false;
                                                                }
                                                            }
                                                        }
                                                        // After this swap the drop-down is hidden, so only
                                                        // one entry can be edited per opening of the dialog.
                                                        Name_Txt.Visible = true;
                                                        Name_cob.Visible = false;
                                                    }
                                                }

                                            }

                                        }

                                    }

                                }
                            }
                        }
                    }

                }

                // Reached even when no matching entry was found, so the button can be enabled with
                // the fields still empty. The empty-field check in the click handler then stops
                // the update.
                Set_but.Enabled = true;
            }
            catch
            {
                MessageBox.Show(UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0005, UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

        //基础信息集
        public System.Data.DataSet BaseMsg
        {
            // Must hold a table named by InterfaceMsg with a string "name" column before the form
            // loads in Update or Delete mode.
            get { return _BaseMsg; }
            set { _BaseMsg = value; }
        }
        //判断信息是否做出改变
        public bool ChangeMessage
        {
            // Lets the caller see after closing whether the action button was pressed. It does not
            // say whether the save succeeded.
            get { return _ChangeMessage; }
            set { _ChangeMessage = value; }
        }
        //基础信息的存储路径
        public string FilePathName
        {
            get { return _FilePathName; }
            set { _FilePathName = value; }
        }


        /// <summary>
        /// Replaces the designer's label, checkbox and title texts with resource strings. The
        /// button text is not set here; Load sets it per mode.
        /// </summary>
        private void ApplyUIText()
        {
            this.Label5.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_Label5_Text;
            this.Label2.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_Label2_Text;
            this.Label1.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_Label1_Text;
            this.label3.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_label3_Text;
            this.label4.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_label4_Text;
            this.label6.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_label6_Text;
            this.Enabled_Chk.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_Enabled_Chk_Text;
            this.Text = UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_InfaceMsg_Text;
        }
    }
}
