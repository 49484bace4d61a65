/*
 * Dialog that adds, renames or deletes a device entry in the device XML configuration file, in the
 * mode the caller puts in OperateMsg before showing it. The caller also supplies BaseMsg and
 * InterfaceMsg, a DataSet and the name of one of its tables, whose tablename/tableexplain rows
 * fill the combo box in Update and Delete modes. On Load the mode decides which controls are
 * visible. In Update mode, choosing a combo entry swaps the combo for an editable code box. The
 * button runs CheckOverlap and then AddCrunode or UpdateEqu, or runs DelCrunode directly; each
 * reloads the shared XmlDocument from disk, edits the npos/DeviceConfig subtree and saves the
 * file, after which the cash drawers are re-enabled and the form closes.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.Xml; 
using System.Data;
using System.IO;

namespace UFIDA.Retail.NPos
{
	/// <summary>
	/// Summary description for EquipmentMsg.
	/// </summary>
	public class EquipmentMsg : System.Windows.Forms.Form
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox EquipmenName_Txt;
		private System.Windows.Forms.ComboBox EquipmenID_Cob;
		private System.Windows.Forms.Button Set_but;
		private System.Windows.Forms.TextBox EquipmenID_Txt;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label EquipmenID_lab;
		private System.ComponentModel.Container components = null;
		/// <summary>
		/// Mode string set through OperateMsg; Load and Set_but_Click compare it case-sensitively
		/// with "Add", "Update" and "Delete", and any other value matches no case, so the form
		/// shows its designer layout and the button does nothing.
		/// </summary>
		private string _OperateMsg = null;
		/// <summary>
		/// Reset to false on every Load and set to true on every button click, even when the click
		/// writes nothing, so the caller can read ChangeMessage after the dialog closes.
		/// </summary>
		private bool _ChangeMessage = false;
		/// <summary>
		/// Name of the table inside _BaseMsg that lists the existing entries; the code reads its
		/// "tableexplain" and "tablename" columns.
		/// </summary>
		private string _InterfaceMsg = null;
        /// <summary>
        /// Starts as an empty DataSet, so a caller that never sets BaseMsg gets no table from the
        /// lookup in Update or Delete mode, and Load falls into its catch.
        /// </summary>
        private DataSet _BaseMsg = new DataSet();
        /// <summary>
        /// Only an initial value; EquipmentMsg_Load replaces it with the path from
        /// DeviceConfig.GetDeviceCfgFileName before any XML method runs.
        /// </summary>
        private string _ConfigFilePath_Str_Dim = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,
			System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
        /// <summary>
        /// One document shared by all the XML methods; each of them calls Load first, so nothing
        /// left over from an earlier operation carries into the next.
        /// </summary>
        private System.Xml.XmlDocument doc = new XmlDocument();

		public EquipmentMsg()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
            // Runs after InitializeComponent so the resource strings replace the designer's
            // placeholder texts such as "button1".
            ApplyUIText();
            // With no resolver, loading the config document does not fetch external resources such
            // as DTDs or entities it refers to.
            doc.XmlResolver = null;
		}

		/// <summary>
		/// Clean up any resources being used.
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

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.EquipmenName_Txt = new System.Windows.Forms.TextBox();
            this.Set_but = new System.Windows.Forms.Button();
            this.EquipmenID_Cob = new System.Windows.Forms.ComboBox();
            this.EquipmenID_Txt = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.EquipmenID_lab = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(16, 32);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(89, 12);
            this.label1.TabIndex = 0;
            this.label1.Text = "设备管理代码：";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(16, 64);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(89, 12);
            this.label2.TabIndex = 2;
            this.label2.Text = "设备管理名称：";
            // 
            // EquipmenName_Txt
            // 
            this.EquipmenName_Txt.Location = new System.Drawing.Point(112, 56);
            this.EquipmenName_Txt.Name = "EquipmenName_Txt";
            this.EquipmenName_Txt.Size = new System.Drawing.Size(176, 21);
            this.EquipmenName_Txt.TabIndex = 3;
            this.EquipmenName_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.EquipmenName_Txt_KeyPress);
            // 
            // Set_but
            // 
            this.Set_but.Location = new System.Drawing.Point(208, 88);
            this.Set_but.Name = "Set_but";
            this.Set_but.Size = new System.Drawing.Size(80, 25);
            this.Set_but.TabIndex = 4;
            this.Set_but.Text = "button1";
            this.Set_but.Click += new System.EventHandler(this.Set_but_Click);
            // 
            // EquipmenID_Cob
            // 
            this.EquipmenID_Cob.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.EquipmenID_Cob.Location = new System.Drawing.Point(112, 32);
            this.EquipmenID_Cob.Name = "EquipmenID_Cob";
            this.EquipmenID_Cob.Size = new System.Drawing.Size(176, 20);
            this.EquipmenID_Cob.TabIndex = 7;
            this.EquipmenID_Cob.SelectedIndexChanged += new System.EventHandler(this.EquipmenID_Cob_SelectedIndexChanged);
            // 
            // EquipmenID_Txt
            // 
            this.EquipmenID_Txt.Location = new System.Drawing.Point(112, 32);
            this.EquipmenID_Txt.Name = "EquipmenID_Txt";
            this.EquipmenID_Txt.Size = new System.Drawing.Size(176, 21);
            this.EquipmenID_Txt.TabIndex = 8;
            this.EquipmenID_Txt.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.EquipmenID_Txt_KeyPress);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(16, 8);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(89, 12);
            this.label3.TabIndex = 9;
            this.label3.Text = "设备管理代码：";
            // 
            // EquipmenID_lab
            // 
            this.EquipmenID_lab.Location = new System.Drawing.Point(112, 8);
            this.EquipmenID_lab.Name = "EquipmenID_lab";
            this.EquipmenID_lab.Size = new System.Drawing.Size(176, 16);
            this.EquipmenID_lab.TabIndex = 10;
            // 
            // EquipmentMsg
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.ClientSize = new System.Drawing.Size(296, 119);
            this.Controls.Add(this.EquipmenID_lab);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.EquipmenID_Txt);
            this.Controls.Add(this.EquipmenID_Cob);
            this.Controls.Add(this.EquipmenName_Txt);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.Set_but);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EquipmentMsg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "设备管理";
            this.Load += new System.EventHandler(this.EquipmentMsg_Load);
            this.ResumeLayout(false);
            this.PerformLayout();
		}
		#endregion

		/// <summary>
		/// Sets up the controls for the current mode. Add shows empty code and name boxes. Update
		/// and Delete fill the combo from the InterfaceMsg table and keep the button disabled until
		/// an entry is chosen.
		/// </summary>
		private void EquipmentMsg_Load(object sender, System.EventArgs e)
		{
			try
			{
                // Every later Load or Save in this form uses this path, so it must be set before
                // the button can be clicked.
                _ConfigFilePath_Str_Dim = DeviceConfig.GetDeviceCfgFileName(true);

				_ChangeMessage = false ;

				DataTable tempDataRow_Dim = new DataTable();
				switch (_OperateMsg)
				{
					case "Add":
                        Set_but.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0003;
						
						EquipmenID_Cob.Visible = false ;
						EquipmenID_lab.Visible = true;
						label3.Visible = false ;
						label1.Visible = true ;

						label2.Visible = true ;

						EquipmenID_Txt.Visible = true;
						EquipmenID_Txt.Text = "";
						EquipmenName_Txt.Visible = true;
						EquipmenName_Txt.Text = "";
						EquipmenID_Txt.Focus();
						break;
					// Update shows the combo in place of the code box; the code box only comes
					// back after a selection, in EquipmenID_Cob_SelectedIndexChanged.
					case "Update":
						EquipmenID_Cob.Visible = true;
						EquipmenID_lab.Visible = true ;
						label3.Visible = true ;
						label1.Visible = true ;
						label2.Visible = true ;
						EquipmenID_Txt.Visible = false;
						EquipmenName_Txt.Visible = true;

						//设置按钮是否可用
						Set_but.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0003;
						Set_but.Enabled = false;

                        EquipmenID_Cob.Items.Clear();
                        // DataTableCollection returns null for an unknown table name, so the
                        // foreach below then throws and the catch shows RES_STR_INFO_0005.
                        tempDataRow_Dim = _BaseMsg.Tables[_InterfaceMsg];
                        foreach (DataRow OrndataRow in tempDataRow_Dim.Rows)
						{
							EquipmenID_Cob.Items.Add((string)OrndataRow["tableexplain"]);
						}
						EquipmenID_Txt.SelectionStart = 0;
						EquipmenID_Txt.SelectionLength = EquipmenID_Txt.Text.Length ;
						EquipmenID_Txt.Focus();
						break;
					// Delete hides the name and code boxes and shows only the combo; the button
					// label comes from RES_STR_INFO_0004.
					case "Delete":
						EquipmenID_Cob.Visible = true;
						EquipmenID_lab.Visible = false ;
						label3.Visible = false ;
						label1.Visible = true ;

						label2.Visible = false ;
						EquipmenID_Txt.Visible = false;
						EquipmenName_Txt.Visible = false;

						Set_but.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0004;
						Set_but.Enabled = false;

                        tempDataRow_Dim = _BaseMsg.Tables[_InterfaceMsg];
                        EquipmenID_Cob.Items.Clear();
						foreach (DataRow OrndataRow in tempDataRow_Dim.Rows)
						{
							EquipmenID_Cob.Items.Add((string)OrndataRow["tableexplain"]);
						}

						break;
				}

			}
			catch
			{
                // Any failure while setting up the form is only shown as a message; the form stays
                // open with whatever controls had been set so far.
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0005,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		/// <summary>
		/// In Update mode, turns the chosen explanation into editable fields. EquipmenID_lab ends
		/// up holding the entry's current tablename, which UpdateEqu later uses to find the old
		/// nodes. In every mode a selection enables the button.
		/// </summary>
		private void EquipmenID_Cob_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			try
			{
				DataTable tempDataRow_Dim = new DataTable();
				tempDataRow_Dim = _BaseMsg.Tables[_InterfaceMsg];

				if(_OperateMsg == "Update")
				{
					EquipmenID_lab.Text = EquipmenID_Cob.Text;
					// The name box starts with the chosen explanation, and the lookup below uses
					// that text, so it must be filled before the Select call.
					EquipmenName_Txt.Text = EquipmenID_Cob.Text;

					EquipmenID_Txt.Visible = true ;
					EquipmenID_Cob.Visible = false ;

					// Single quotes are doubled so that the value is read as a DataTable filter
					// literal; for example, A'B becomes tableexplain ='A''B'. When several rows
					// match, the last row's tablename is the one kept.
					DataRow[] tempDataRow_Din = tempDataRow_Dim.Select("tableexplain ='" + EquipmenName_Txt.Text.Replace("'", "''") + "'");
					foreach (DataRow OrndataRow in tempDataRow_Din)
					{
						EquipmenID_Txt.Text = (string)OrndataRow["tablename"];
						EquipmenID_lab.Text = EquipmenID_Txt.Text;
					}
				}

				Set_but.Enabled = true ;


			}
			catch
			{
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0037,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

		/// <summary>
		/// Writes a new device node, named by the code box text and holding six child values, and a
		/// matching explain node with tablename and tableexplain under npos/DeviceConfig, then
		/// saves the file. Errors, including a missing file, are shown here and are not passed to
		/// the caller.
		/// </summary>
		private void AddCrunode(string name, string type, string assembly, string attributetype, string attributeassembly, string enabled, string tablename, string tableexplain)
		{
			try
			{
				// The thrown exception goes straight to this method's own catch, so a missing file
				// produces the RES_STR_INFO_0038 message and no write.
				if(!File.Exists(_ConfigFilePath_Str_Dim))
				{
					throw new FileNotFoundException("Config 文件不存在！");
				}
				
				doc.Load(_ConfigFilePath_Str_Dim);
				XmlNode root = doc.DocumentElement;
				string aaaa;

				//取得根节点
				XmlNode myxmlnode = doc.DocumentElement;
				IEnumerator ienum = myxmlnode.GetEnumerator();

				while (ienum.MoveNext())
				{
					XmlNode xmlnode = (XmlNode)ienum.Current;
					aaaa = xmlnode.Name.ToString();
					if(aaaa == "npos")
					{
						myxmlnode = xmlnode;

						IEnumerator ienum1 = myxmlnode.GetEnumerator();
						while(ienum1.MoveNext())
						{
							xmlnode = (XmlNode)ienum1.Current;
							aaaa = xmlnode.Name.ToString() ;
							if(aaaa == "DeviceConfig")
							{
								myxmlnode = xmlnode;

								// CreateElement requires a valid XML name, so a code such as one
								// starting with a digit or containing a space throws an
								// XmlException and goes to the catch.
								XmlElement Cnn = doc.CreateElement(EquipmenID_Txt.Text);
								myxmlnode.AppendChild(Cnn);

								// The element was just appended, so LastChild is that element and
								// the name test passes whenever CreateElement succeeded.
								xmlnode = myxmlnode.LastChild ;
								if(xmlnode.Name == EquipmenID_Txt.Text)
								{
									XmlElement Dsn = doc.CreateElement("name");
									xmlnode.AppendChild(Dsn);
									Dsn.InnerText = name;
									XmlElement Dbname = doc.CreateElement("type");
									xmlnode.AppendChild(Dbname);
									Dbname.InnerText = type;
									XmlElement DbEnvironment = doc.CreateElement("assembly");
									xmlnode.AppendChild(DbEnvironment);
									DbEnvironment.InnerText = assembly;
									XmlElement CnnStr = doc.CreateElement("attributetype");
									xmlnode.AppendChild(CnnStr);
									CnnStr.InnerText = attributetype;
									XmlElement Dbpath = doc.CreateElement("attributeassembly");
									xmlnode.AppendChild(Dbpath);
									Dbpath.InnerText = attributeassembly;
									XmlElement Host = doc.CreateElement("enabled");
									xmlnode.AppendChild(Host);
									Host.InnerText = enabled;
								}

								// Explain nodes sit beside the device nodes under DeviceConfig;
								// CheckOverlap, UpdateEqu and DelCrunode find entries through
								// their tablename and tableexplain children.
								XmlElement CnnA = doc.CreateElement("explain");
								myxmlnode.AppendChild(CnnA);
								xmlnode = myxmlnode.LastChild;

								XmlElement DsnA = doc.CreateElement("tablename");
								xmlnode.AppendChild(DsnA);
								DsnA.InnerText = tablename;
								XmlElement DbnameA = doc.CreateElement("tableexplain");
								xmlnode.AppendChild(DbnameA);
								DbnameA.InnerText = tableexplain;

								// Saves once for each DeviceConfig node found under an npos node,
								// so the file on disk reflects every append up to that point.
								doc.Save(_ConfigFilePath_Str_Dim);
							}

						}
					}
				}
			}
			catch
			{
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0038,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}

		}

		/// <summary>
		/// Deletes the explain node whose tableexplain equals the combo text and keeps its
		/// tablename in Nfn. A second pass then removes the DeviceConfig child element named Nfn.
		/// doc.Load sits outside the try, so a load failure reaches Set_but_Click's catch instead
		/// of the RES_STR_INFO_0039 message.
		/// </summary>
		private void DelCrunode()
		{
			string Nfn = "" ;
			doc.Load(_ConfigFilePath_Str_Dim);
			XmlNode root = doc.DocumentElement;
			string aaaa;

			//取得根节点
			XmlNode myxmlnode = doc.DocumentElement;
			IEnumerator ienum = myxmlnode.GetEnumerator();
			XmlNode xmlnode, xmlnode2, xmlnode3,xmlnode4,xmlnode5, xmlnode6;
			string mn = "";
			try
			{
				while (ienum.MoveNext())
				{
					xmlnode = (XmlNode)ienum.Current;
					aaaa = xmlnode.Name.ToString();
					if(aaaa == "npos")
					{
						IEnumerator ienum1 = xmlnode.GetEnumerator();

						while(ienum1.MoveNext())
						{
							xmlnode2 = (XmlNode)ienum1.Current;
							aaaa = xmlnode2.Name.ToString();
							if(aaaa == "DeviceConfig")
							{
								IEnumerator ienum2 = xmlnode2.GetEnumerator();
								while(ienum2.MoveNext())
								{
									xmlnode3 = (XmlNode)ienum2.Current;
									aaaa = xmlnode3.Name.ToString();
									if(aaaa == "explain")
									{

										IEnumerator ienum3 = xmlnode3.GetEnumerator();
										while(ienum3.MoveNext())
										{
											xmlnode5 = (XmlNode)ienum3.Current;
											aaaa = xmlnode5.Name.ToString();
											if(aaaa == "tableexplain")
											{
												mn = xmlnode5.InnerText ;
												if(mn == EquipmenID_Cob.Text)
												{
													xmlnode4 = xmlnode5.ParentNode;
													
													IEnumerator ienum4 = xmlnode4.GetEnumerator();
													while(ienum4.MoveNext())
													{
														xmlnode6 = (XmlNode)ienum4.Current;
														aaaa = xmlnode6.Name.ToString();
														if(aaaa == "tablename")
														{
															Nfn = xmlnode6.InnerText ;
														}
													}
													// Removes the whole explain node (the parent of
													// tableexplain), so its tablename and tableexplain
													// go together.
													xmlnode4.ParentNode.RemoveChild(xmlnode5.ParentNode);
												}
												else
												{
													ienum3.MoveNext();
												}
											}
										}
									}
								}
							}
						}
					}
				}


				// The second pass starts again from the document root because the first pass only
				// removed explain nodes; the device element itself is found here by its name.
				XmlNode myxmlnode1 = doc.DocumentElement;
				IEnumerator ienum5 = myxmlnode1.GetEnumerator();

				while (ienum5.MoveNext())
				{
					XmlNode xmlnode1 = (XmlNode)ienum5.Current;
					aaaa = xmlnode1.Name.ToString();
					if(aaaa == "npos")
					{
						myxmlnode1 = xmlnode1;

						IEnumerator ienum6 = myxmlnode1.GetEnumerator();
						while(ienum6.MoveNext())
						{
							xmlnode1 = (XmlNode)ienum6.Current;
							aaaa = xmlnode1.Name.ToString() ;
							if(aaaa == "DeviceConfig")
							{
								myxmlnode1 = xmlnode1;

								IEnumerator ienum7 = myxmlnode1.GetEnumerator();
								while(ienum7.MoveNext())
								{
									xmlnode1 = (XmlNode)ienum7.Current;
									aaaa = xmlnode1.Name.ToString() ;
									// When no explain matched, Nfn stays the empty string, and no
									// element name can be empty, so nothing is removed and the
									// file is still saved.
									if(aaaa == Nfn)
									{
										myxmlnode1 = xmlnode1.ParentNode ;
										myxmlnode1.RemoveChild(xmlnode1);
									}
								}
							}
						}
					}
				}

				doc.Save(_ConfigFilePath_Str_Dim);
			}
			catch
			{
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0039,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}

		}

		/// <summary>
		/// Returns true when some npos/DeviceConfig/explain node has a tablename whose text equals
		/// the combo box text. It stops at the first match through the chain of breaks. On any
		/// error it shows RES_STR_INFO_0040 and returns false.
		/// </summary>
		private bool CheckOverlap()
		{
			bool bbbb = false ;

			try
			{
				// Loads the file again, so the check sees what is on disk now, not what an earlier
				// call left in doc.
				doc.Load(_ConfigFilePath_Str_Dim);
				XmlNode root = doc.DocumentElement;
				string aaaa;

				//取得根节点
				XmlNode myxmlnode = doc.DocumentElement;
				IEnumerator ienum = myxmlnode.GetEnumerator();
				myxmlnode.GetEnumerator();

				while (ienum.MoveNext())
				{
					XmlNode xmlnode = (XmlNode)ienum.Current;
					aaaa = xmlnode.Name.ToString();
					if(aaaa == "npos")
					{
						myxmlnode = xmlnode;

						XmlNode xmlnode2;

						IEnumerator ienum1 = myxmlnode.GetEnumerator();

						while(ienum1.MoveNext())
						{
							xmlnode = (XmlNode)ienum1.Current;
							aaaa = xmlnode.Name.ToString();
							if(aaaa == "DeviceConfig")
							{
								IEnumerator ienum2 = xmlnode.GetEnumerator();

								while(ienum2.MoveNext())
								{
									xmlnode = (XmlNode)ienum2.Current;
									aaaa = xmlnode.Name.ToString();
									if(aaaa == "explain")
									{
										xmlnode2 = xmlnode;

										IEnumerator ienum3 = xmlnode2.GetEnumerator();

										while(ienum3.MoveNext())
										{
											XmlNode xmlnode3;
											xmlnode3 = (XmlNode)ienum3.Current;
											aaaa = xmlnode3.Name.ToString();
											if(aaaa == "tablename")
											{
												if(xmlnode3.InnerText == EquipmenID_Cob.Text)
												{
													bbbb = true ;
													break;
												}
											}
										}
									}
									if(bbbb)
										break;
								}
							}
						}

					}
					if(bbbb)
						break;
				}

				return bbbb ;
			}
			catch
			{
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0040,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				return bbbb ;
			}
		}

		/// <summary>
		/// Renames an entry. It finds the explain node whose tablename equals EquipmenID_lab (the
		/// old code) and replaces it with one holding the new code and name. It then copies the six
		/// values of the device element named by the old code into a new element named by the new
		/// code and removes the old element. The initial load is outside the try, like in
		/// DelCrunode.
		/// </summary>
		private void UpdateEqu()
		{
			bool bbbb = false ;

			doc.Load(_ConfigFilePath_Str_Dim);
			XmlNode root = doc.DocumentElement;
			string aaaa;

			//取得根节点
			XmlNode myxmlnode = doc.DocumentElement;
			IEnumerator ienum = myxmlnode.GetEnumerator();
			myxmlnode.GetEnumerator();
			XmlElement ele ;
			XmlNode xmlnode, xmlnode1, xmlnode3, xmlnode4, xmlnode5;
			string Cnm = "", Dbnm = "", Dbpat="", Cn="",Dnm="", Db="";
			try
			{
				while (ienum.MoveNext())
				{
					xmlnode1 = (XmlNode)ienum.Current;
					aaaa = xmlnode1.Name.ToString();
					if(aaaa == "npos")
					{

						IEnumerator ienum1 = xmlnode1.GetEnumerator();

						while(ienum1.MoveNext())
						{
							xmlnode3 = (XmlNode)ienum1.Current;
							aaaa = xmlnode3.Name.ToString();
							if(aaaa == "DeviceConfig")
							{
								IEnumerator ienum2 = xmlnode3.GetEnumerator();

								while(ienum2.MoveNext())
								{
									xmlnode = (XmlNode)ienum2.Current;
									aaaa = xmlnode.Name.ToString();
									if(aaaa == "explain")
									{
										xmlnode5 = xmlnode;

										IEnumerator ienum3 = xmlnode5.GetEnumerator();

										while(ienum3.MoveNext())
										{
											xmlnode4 = (XmlNode)ienum3.Current;
											aaaa = xmlnode4.Name.ToString();
											if(aaaa == "tablename")
											{
												// EquipmenID_lab still holds the old tablename from
												// the combo selection; the code box already holds
												// the new one.
												if(xmlnode4.InnerText == EquipmenID_lab.Text)
												{
													
													// The new explain node is appended at the end of
													// DeviceConfig instead of at the old node's
													// position, so the order of entries in the file
													// changes.
													xmlnode4.ParentNode.ParentNode.RemoveChild(xmlnode4.ParentNode);
													ele = doc.CreateElement("explain");
													xmlnode3.AppendChild(ele);
													xmlnode5 = xmlnode3.LastChild;

													XmlElement CnnA = doc.CreateElement("tablename");
													xmlnode5.AppendChild(CnnA);
													CnnA.InnerText = EquipmenID_Txt.Text ;
													XmlElement DsnA = doc.CreateElement("tableexplain");
													xmlnode5.AppendChild(DsnA);
													DsnA.InnerText = EquipmenName_Txt.Text;

													bbbb = true ;
												}
											}
										}
										if(bbbb)
											break;
									}
								}
							}
						}
					}
					if(bbbb)
						break;
				}

				// This second pass starts from the root and goes through npos and DeviceConfig
				// again; the device element is found by its element name, which equals the old
				// code.
				XmlNode myxmlnode1 = doc.DocumentElement;
				IEnumerator ienum5 = myxmlnode1.GetEnumerator();
				
				while (ienum5.MoveNext())
				{
					xmlnode1 = (XmlNode)ienum5.Current;
					aaaa = xmlnode1.Name.ToString();
					if(aaaa == "npos")
					{
						XmlNode xmlnode11;
						IEnumerator ienum6 = xmlnode1.GetEnumerator();
						while(ienum6.MoveNext())
						{
							xmlnode3 = (XmlNode)ienum6.Current;
							aaaa = xmlnode3.Name.ToString() ;
							if(aaaa == "DeviceConfig")
							{
								IEnumerator ienum7 = xmlnode3.GetEnumerator();
								while(ienum7.MoveNext())
								{
									xmlnode11 = (XmlNode)ienum7.Current;
									aaaa = xmlnode11.Name.ToString() ;
									// If the old and new codes are equal, the element gets the
									// same name and the same values, and the old one is removed.
									if(aaaa == EquipmenID_lab.Text)
									{
										IEnumerator ienum8 = xmlnode11.GetEnumerator();
								
										while(ienum8.MoveNext())
										{
											xmlnode = (XmlNode)ienum8.Current;
											if(xmlnode.Name == "name")
											{
												Cnm = xmlnode.InnerText ;
											}
											if(xmlnode.Name == "type")
											{
												Dbnm = xmlnode.InnerText ;
											}
											if(xmlnode.Name == "assembly")
											{
												Dbpat = xmlnode.InnerText ;
											}
											if(xmlnode.Name == "attributetype")
											{
												Cn = xmlnode.InnerText ;
											}
											if(xmlnode.Name == "attributeassembly")
											{
												Dnm = xmlnode.InnerText ;
											}
											if(xmlnode.Name == "enabled")
											{
												Db = xmlnode.InnerText ;
											}

										}

										// The new code must be a valid XML name; otherwise
										// CreateElement throws and the catch shows
										// RES_STR_INFO_0041 before anything is saved.
										XmlElement CnnA = doc.CreateElement(EquipmenID_Txt.Text);
										xmlnode3.AppendChild(CnnA);
										xmlnode = xmlnode3.LastChild ;

										XmlElement DsnA = doc.CreateElement("name");
										xmlnode.AppendChild(DsnA);
										DsnA.InnerText = Cnm ;
										XmlElement DbnameA = doc.CreateElement("type");
										xmlnode.AppendChild(DbnameA);
										DbnameA.InnerText = Dbnm;
										XmlElement EnviromentA = doc.CreateElement("assembly");
										xmlnode.AppendChild(EnviromentA);
										EnviromentA.InnerText = Dbpat;
										XmlElement CntA = doc.CreateElement("attributetype");
										xmlnode.AppendChild(CntA);
										CntA.InnerText = Cn;
										XmlElement DBA = doc.CreateElement("attributeassembly");
										xmlnode.AppendChild(DBA);
										DBA.InnerText = Dnm;
										XmlElement HA = doc.CreateElement("enabled");
										xmlnode.AppendChild(HA);
										HA.InnerText = Db;
										

										// The old element is removed only after its values were
										// copied into the new one.
										xmlnode11.ParentNode.RemoveChild(xmlnode11);

									}
								}
							}
						}
					}
				}

                
				// Saves only when both passes finish without an exception; on any error the file
				// keeps its earlier content.
				doc.Save(_ConfigFilePath_Str_Dim);
			}
			catch
			{
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0041,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}

		}

		/// <summary>
		/// Carries out the chosen mode. Add and Update first ask CheckOverlap and show
		/// RES_STR_INFO_0044 instead of writing when it reports a match. Delete writes without a
		/// check. Every listed mode closes the form afterwards, whether or not a write happened.
		/// </summary>
		private void Set_but_Click(object sender, System.EventArgs e)
		{
			try
			{
				_ChangeMessage = true ;

				bool dr ;

				switch (_OperateMsg)
				{
					case "Add":
						// AddCrunode, UpdateEqu and DelCrunode show their own error messages for
						// most failures, so the success message after them can still appear when
						// the write failed.
						dr = CheckOverlap();
						if(dr == false)
						{
							AddCrunode(EquipmenName_Txt.Text,"UFIDA.Retail.NPos.StandEquipment","UFIDA.Retail.NPos.StandEquipment",
								"UFIDA.Retail.NPos.StandEquipment","UFIDA.Retail.NPos.SetAttribute","false",EquipmenID_Txt.Text,EquipmenName_Txt.Text);
							// ResetCashDrawerConfig is called inside the loop, once for each
							// drawer, after that drawer's Enabled flag is set.
							foreach (CashDrawerConfig drawer in DeviceManager.getConfig(false).CashDrawers)
							{
								drawer.Enabled = true;
								DeviceManager.ResetCashDrawerConfig();
							}
                            System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0042,
                                UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0043,
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						}
						else
						{
                            System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0044,
                                UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0016, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						}
						Close();
						break;
					case "Update":
						dr = CheckOverlap();
						if(dr == false)
						{
							UpdateEqu();
							foreach (CashDrawerConfig drawer in DeviceManager.getConfig(false).CashDrawers)
							{
								drawer.Enabled = true;
								DeviceManager.ResetCashDrawerConfig();
							}
                            System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0045,
                                UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						}
						else
						{
                            System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0044,
                                UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0016, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						}
						Close();
						break;
					// Delete needs no overlap check because it only removes nodes matched by the
					// combo text.
					case "Delete":

						DelCrunode();
						foreach (CashDrawerConfig drawer in DeviceManager.getConfig(false).CashDrawers)
						{
							drawer.Enabled = true;
							DeviceManager.ResetCashDrawerConfig();
						}
                        System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0042,
                            UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0043, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
						Close();
						break;

				}

			}
			catch
			{
                // Reached when a step outside the helpers' own catches fails, such as the doc.Load
                // calls in DelCrunode and UpdateEqu; the form then stays open.
                System.Windows.Forms.MessageBox.Show(UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0005,
                    UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_INFO_0006, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
			}
		}

        /// <summary>
        /// Enter (char 13) in the name box moves focus to the button, so a second Enter clicks it.
        /// </summary>
        private void EquipmenName_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                Set_but.Focus();
            }
        }

		/// <summary>
		/// Enter in the code box selects all the text in the name box and focuses it, so typing
		/// replaces the old name.
		/// </summary>
		private void EquipmenID_Txt_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			if ( e.KeyChar == 13)
			{
				EquipmenName_Txt.SelectionStart = 0;
				EquipmenName_Txt.SelectionLength = EquipmenName_Txt.Text.Length ;
				EquipmenName_Txt.Focus();
			}
		}

		/// <summary>
		/// Must name a table in BaseMsg before Load runs in Update or Delete mode.
		/// </summary>
		public string InterfaceMsg
		{
			set{_InterfaceMsg = value ;}
			get{return _InterfaceMsg;}
		}

		/// <summary>
		/// Must be set before the form loads, because Load reads it once to lay out the controls.
		/// </summary>
		public string OperateMsg
		{
			set{_OperateMsg = value ;}
			get{return _OperateMsg;}
		}

		/// <summary>
		/// Read in Load, in the selection handler and through the InterfaceMsg table name; a null
		/// value makes those lookups throw into their catch blocks.
		/// </summary>
		public DataSet BaseMsg
		{
			set{_BaseMsg = value ;}
			get{return _BaseMsg;}
		}

		/// <summary>
		/// The caller reads this after the dialog closes to learn whether the button was pressed.
		/// </summary>
		public bool ChangeMessage
		{
			set{_ChangeMessage = value ;}
			get{return _ChangeMessage;}
		}

        /// <summary>
        /// Replaces the designer texts with resource strings; Load then overwrites Set_but.Text
        /// again for Add, Update and Delete.
        /// </summary>
        private void ApplyUIText()
        {
            label1.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_EquipmentMsg_label1_Text;
            label2.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_EquipmentMsg_label2_Text;
            Set_but.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_EquipmentMsg_Set_but_Text;
            label3.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_EquipmentMsg_label3_Text;
            this.Text = UFIDA.Retail.NPos.UFIDA_Retail_NPos_DeviceManager.RES_STR_CONTROL_EquipmentMsg_Text;
        }
    }
}
