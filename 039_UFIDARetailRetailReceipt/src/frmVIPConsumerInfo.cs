/*
 * Shows a read-only profile of one VIP customer on three tabs: base fields, consumption details
 * and notes. Load reads an ArrayList from Tag (card code at index 0, layout file name at index 1),
 * loads that XML layout and calls Init. InitControl builds one disabled text box per displayed
 * Member node and records each field's format in map. SetData then queries the customer row and
 * writes each column into the control with the same Name, using map for dates and decimals. Init
 * also adds or removes the list and note tabs from the layout's IsDisplay attributes, and
 * FormClosed runs whatever note SQL the note control has collected.
 */
using System;
using System.Collections;


using System.Text;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.Common;


using System.Xml;
using UFIDA.Retail.Utility;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// VIP顾客信息
    /// </summary>
    public class frmVIPConsumerInfo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Clicking this picture box opens the modify dialog, then reloads the field values.
        /// </summary>
        private System.Windows.Forms.PictureBox ptbModifyVIP;

        /// <summary>
        /// Card code taken from Tag in Load; every query quotes it through SqlQuote.
        /// </summary>
        string vipCode;
        /// <summary>
        /// Copied from SysPara in Load only when that value is non-null; IsModify and IsOwnerStore
        /// read SysPara.ConnectionString directly instead.
        /// </summary>
        string connectionString;
        /// <summary>
        /// Keyed by control name, valued by .NET format string; SetData looks up DateTime and
        /// decimal columns here, so it must be filled by InitControl first.
        /// </summary>
        System.Collections.Hashtable map;
        System.Xml.XmlDocument baseInfoXml;
        private System.ComponentModel.IContainer components;
        private UControlVIPConsumerNote uctNote;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private System.Windows.Forms.FlowLayoutPanel plDipay;
        private System.Windows.Forms.Button btNote;
        private System.Windows.Forms.Button btList;
        private UControlVIPConsumeList uctList;
        private GroupBox grbUserDef;
        private TabControl tabControl1;
        private TabPage tabPage1;
        private TabPage tabPage2;
        private TabPage tabPage3;
        /// <summary>
        /// noteHeight and listHeight hold the designer heights of the two user controls; intTemp
        /// holds the form width from the previous Resize so the handler can tell growth from
        /// shrinkage.
        /// </summary>
        int noteHeight, listHeight,intTemp;
        private System.Collections.Hashtable objHash = new System.Collections.Hashtable();
        /// <summary>构造函数</summary>
        public frmVIPConsumerInfo()
        {
            // Runs after InitializeComponent because it assigns captions to controls created
            // there.
            InitializeComponent();
            ApplyUIText();
            // Read after InitializeComponent so the designer sizes are in place.
            noteHeight = uctNote.Height;
            listHeight = uctList.Height;
        }

        #region 实例属性
        /// <summary>读取或设置基础信息</summary>
        public System.Xml.XmlDocument XMLBaseInfo
        {
            get { return baseInfoXml; }
            set { baseInfoXml = value; }
        }
        #endregion

        #region 实例方法

        /// <summary>初始化窗体</summary>
        public void Init()
        {
            // Removes the previous field controls so that a repeated Init does not add a second
            // set.
            this.flowLayoutPanel1.Controls.Clear();
            // Must run before SetData, which matches query columns against the control names
            // created here and reads their formats from map.
            InitControl();
            this.uctList.Init();
            // The list control gets the card code before InitGrid and before SetdgvConsumeList
            // queries it.
            this.uctList.vipCode = vipCode;
            this.uctList.InitGrid(baseInfoXml);
            this.uctNote.InitGrid(baseInfoXml);
            SetData();
            SetdgvRemarkList();
            SetdgvConsumeList();
            XmlNode list = baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerList");
            XmlNode note = baseInfoXml.SelectSingleNode("Root/VipConsumer/ConsumerNote ");
            // Keeps the tab order Base, List, Notes. With pages [1,3] present, RemoveAt(1) drops
            // page 3, and the two Adds give [1,2,3]. This relies on tabPage1 staying at index 0,
            // which holds because it is never removed.
            if (Tools.GetBoolAttribute(list as XmlElement, "IsDisplay"))
            {
                uctList.Visible = true;
                if (!tabControl1.Controls.Contains(tabPage2))
                {
                    if (tabControl1.Controls.Contains(tabPage3))
                    {
                        tabControl1.Controls.RemoveAt(1);
                        tabControl1.Controls.Add(tabPage2);
                        tabControl1.Controls.Add(tabPage3);
                    }
                    else
                    {
                        tabControl1.Controls.Add(tabPage2);
                    }
                }
            }
            else
            {
                uctList.Visible = false;
                // The page is found by reference, not by a fixed index, because its position
                // depends on which other pages are present.
                for (int i = 0; i < tabControl1.Controls.Count; i++)
                {
                    if (tabControl1.Controls[i] == this.tabPage2)
                    {
                        tabControl1.Controls.RemoveAt(i);
                        break;
                    }
                }
            }
            // When the page is missing, the note page is appended last, after the list page if
            // that page is present.
            if (Tools.GetBoolAttribute(note as XmlElement, "IsDisplay"))
            {
                this.uctNote.Visible = true;
                if (!tabControl1.Controls.Contains(tabPage3))
                {
                    tabControl1.Controls.Add(tabPage3);
                }
            }
            else
            {
                this.uctNote.Visible = false;
                for (int i = 0; i < tabControl1.Controls.Count; i++)
                {
                    if (tabControl1.Controls[i] == this.tabPage3)
                    {
                        tabControl1.Controls.RemoveAt(i);
                        break;
                    }
                }
            }
            // The tabs replace the bottom button strip, so the strip and both buttons start
            // hidden.
            this.plDipay.Visible = false;
            this.btNote.Visible = false;
            this.btList.Visible = false;
            AllDisplay();
        }

        /// <summary>
        /// Returns true only when two counts are positive. The first counts authority rows that
        /// link the operator id (read from SysPara through a resource key) to a specific menu
        /// entry; if there are none, it returns false without the second query. The second counts
        /// VIPConsumer rows for this card whose store appears in StoreDefine.
        /// </summary>
        private bool IsModify()
        {
            string strSQL = "";
            int count = 0;
            strSQL = string.Format("select count(*) from  Authority WITH(NOLOCK) where  fchrid='{0}' and fchrmenuname in(select fchrmenuname from  Menu WITH(NOLOCK) where fchrmenuname='RM0316')", SqlQuote(SysPara.GetString(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0146)));
            // count(*) comes back as an int, so the direct cast matches the scalar type.
            count = (int)SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
            if (count <= 0)
            {
                return false;
            }
            strSQL = string.Format("select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine WITH(NOLOCK)) and fchrvipconsumerid in (select fchrvipconsumerid from dbo.VipCodeCollate WITH(NOLOCK) where fchrvipcode='{0}')", SqlQuote(vipCode));
            count = (int)SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
            if (count > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>初始化控件</summary>
        private void InitControl()
        {
            // A new table on each call keeps a repeated Init from throwing on keys already added;
            // two Member nodes with the same MappingName in one layout would still make Add throw.
            map = new Hashtable();
            DataSet ds = new DataSet();
            StringBuilder sqlStr = new StringBuilder();
            // Two statements in one batch. Tables[0] holds the enabled user-defined field
            // definitions for VIP customers, and Tables[1] holds every card code and total that
            // share this card's consumer id.
            sqlStr.Append("select * from RMUserDefBase where fchrClass='VIP客户' and fbitUsed='1' order by fchruid;");
            sqlStr.AppendFormat("select fchrViPCode,finttotal from VipCodeCollate WITH(NOLOCK)  where fchrvipconsumerid in (select Top 1 fchrvipconsumerid from VipCodeCollate WITH(NOLOCK)  where fchrViPCode='{0}');", SqlQuote(vipCode));
            ds = SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sqlStr.ToString());
            // Controls are added in document order, so the flow layout follows the XML order of
            // the Member nodes.
            XmlNodeList nodes = baseInfoXml.SelectNodes("/Root/VipConsumer/BaseInfo/Member");
            foreach (XmlNode node in nodes)
            {
                if (Tools.GetBoolAttribute(node as XmlElement, "IsDisplay"))
                {
                    // A Button member becomes a panel sized like a field that holds a fixed 75x23
                    // button. IsModify runs its queries once for each such node.
                    if (node.Attributes["DataType"].Value.Equals("Button"))
                    {
                        Panel plBtn = new Panel();
                        plBtn.Name = node.Attributes["MappingName"].Value;

                        int width = Tools.GetIntColumnValue(node.Attributes["Width"].Value);
                        // Width code 1 gives half a row and 2 gives a full row. With a panel width
                        // of 357, half is (357-40)/2 = 158 and full is 357-36 = 321; any other
                        // code leaves the panel at its default size.
                        if (width == 1)
                        {
                            plBtn.Size = new Size((this.flowLayoutPanel1.Width - 40) / 2, 23);
                        }
                        else if (width == 2)
                        {
                            plBtn.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                        }

                        Button btn = new Button();
                        btn.Name = node.Attributes["MappingName"].Value;
                        // The "&M" suffix gives the button an Alt+M mnemonic.
                        btn.Text = node.Attributes["Caption"].Value + "(&M)";
                        btn.Size = new Size(75, 23);
                        btn.FlatStyle = FlatStyle.System;
                        btn.Enabled = IsModify();
                        btn.Click += new EventHandler(btn_Click);

                        this.flowLayoutPanel1.Controls.Add(plBtn);
                        plBtn.Controls.Add(btn);
                    }
                    else
                    {
                        // System fields use MappingName as the control name, so SetData fills them
                        // from the view column of the same name.
                        if (node.Attributes["IsUserDefine"].Value.Equals("0"))
                        {
                            string systemFormat = SysFormat(node.Attributes["Format"].Value);
                            CreateControl(node.Attributes["MappingName"].Value, node.Attributes["Caption"].Value, systemFormat, (int)Convert.ToInt16(node.Attributes["Width"].Value));
                            map.Add(node.Attributes["MappingName"].Value, systemFormat);
                        }
                        else
                        {
                            // A user-defined member gets a control only when a definition row has
                            // a matching fchrDicDbName. The control name gets a "Name" suffix, so
                            // its value comes from the view column with that suffixed name.
                            foreach (DataRow row in ds.Tables[0].Rows)
                            {
                                if (node.Attributes["MappingName"].Value.Equals(row["fchrDicDbName"].ToString()))
                                {
                                    string mapName = row["fchrDicDbName"].ToString() + "Name";
                                    string format = "";
                                    // Decimal fields take their precision from the definition
                                    // row's digit count; other types use the layout's Format code.
                                    if (node.Attributes["DataType"].Value.Equals("Decimal"))
                                    {
                                        format = DecimalToFormat(row["ftinDecimalDigits"].ToString());
                                    }
                                    else
                                    {
                                        format = SysFormat(node.Attributes["Format"].Value);
                                    }
                                    int width = 1;
                                    // Width code 3 defers to the definition: a multi-input field
                                    // spans the full row (2), otherwise it takes half (1).
                                    if (node.Attributes["Width"].Value.Equals("3"))
                                    {
                                        if (Convert.ToBoolean(row["fbitMultiInput"]))
                                        {
                                            width = 2;
                                        }
                                        else
                                        {
                                            width = 1;
                                        }
                                    }
                                    else
                                    {
                                        width = Convert.ToInt16(node.Attributes["Width"].Value);
                                    }
                                    map.Add(mapName, format);
                                    CreateControl(mapName, node.Attributes["Caption"].Value, format, width);
                                }
                            }
                        }
                    }
                }
            }
            // For each card sharing the consumer id, two full-width disabled boxes are added: the
            // card code and its cumulative total. The row index suffix keeps names unique; two
            // cards give fchrViPCode0, finttotal0, fchrViPCode1, finttotal1.
            DataTable dt = ds.Tables[1];
            UFIDA.Retail.Components.ExTextBox etc = new ExTextBox();
            for (int i = 0; i < dt.Rows.Count; i++)
            {
                #region "会员卡号"

                etc = new ExTextBox();
                etc.Name = "fchrViPCode" + i.ToString();
                etc.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0147 + ":";
                etc.ControlValue = dt.Rows[i]["fchrViPCode"].ToString();
                etc.ToolTips = dt.Rows[i]["fchrViPCode"].ToString();
                etc.Format = "";
                etc.Size = new Size(this.flowLayoutPanel1.Width - 40, 21);
                etc.EnableControl = "False";
                this.flowLayoutPanel1.Controls.Add(etc);

                #endregion

                #region "累计金额"

                etc = new ExTextBox();
                etc.Name = "finttotal" + i.ToString();
                etc.Caption = UFIDA_Retail_RetailReceipt.RES_STR_INFO_0148 + ":";
                etc.ControlValue = dt.Rows[i]["finttotal"].ToString();
                etc.ToolTips = dt.Rows[i]["finttotal"].ToString();
                etc.Format = "";
                etc.Size = new Size(this.flowLayoutPanel1.Width - 40, 21);
                etc.EnableControl = "False";
                this.flowLayoutPanel1.Controls.Add(etc);

                #endregion
            }
        }

        private void btn_Click(object sender, EventArgs e)
        {
            // The form hides while the modal editor is open. Afterwards only the values are
            // refreshed through SetData; the set of controls is not rebuilt.
            this.Visible = false;
            frmVIPConsumerInfoModify frm = new frmVIPConsumerInfoModify();
            frm.Tag = vipCode;
            frm.ShowDialog(this);
            this.SetData();
            this.Visible = true;
        }

        private void SetDataOld()
        {
            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("select top 1  * from ViewVipConsumerList  WITH(NOLOCK) where fchrvipconsumerid in(");
            sbSql.Append("select  fchrvipconsumerid from VipCodeCollate  WITH(NOLOCK) where ");
            sbSql.AppendFormat("fchrVipCode='{0}')", SqlQuote(vipCode));
            DataSet ds = new DataSet();
            ds = SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sbSql.ToString());

            if (ds.Tables[0].Rows.Count > 0)
            {
                DataRow row = ds.Tables[0].Rows[0];

                foreach (Control ctl in this.flowLayoutPanel1.Controls)
                {
                    foreach (DataColumn col in ds.Tables[0].Columns)
                    {
                        if (ctl.Name.Equals(col.ColumnName))
                        {


                            if (col.DataType.Equals(typeof(DateTime)))
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = row[col].ToString() == "" ? "" : Convert.ToDateTime(row[col]).ToString(map[col.ColumnName].ToString());

                            }
                            else if (col.DataType.Equals(typeof(decimal)))
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = Tools.GetDblColumnValue(row[col]).ToString(map[col.ColumnName].ToString());
                            }
                            else
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = row[col].ToString();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Takes the first view row whose consumer id owns the card and copies each column into the
        /// control whose Name equals the column name; the match is exact and case-sensitive. When
        /// no row is found, the controls keep their earlier values.
        /// </summary>
        private void SetData()
        {
            #region 给会员基础信息赋值

            StringBuilder sbSql = new StringBuilder();
            sbSql.Append("select top 1  * from ViewVipConsumerList  WITH(NOLOCK) where fchrvipconsumerid in(");
            sbSql.Append("select  fchrvipconsumerid from VipCodeCollate  WITH(NOLOCK) where ");
            sbSql.AppendFormat("fchrVipCode='{0}')", SqlQuote(vipCode));
            DataSet ds = new DataSet();
            string colName = "";
            string value = "";
            ds = SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sbSql.ToString());
            // Queried once before the loops, so decryption of every contact column follows the
            // same ownership result.
            bool isOwnerStore = this.IsOwnerStore();
            if (ds.Tables[0].Rows.Count > 0)
            {
                DataRow row = ds.Tables[0].Rows[0];

                foreach (Control ctl in this.flowLayoutPanel1.Controls)
                {
                    foreach (DataColumn col in ds.Tables[0].Columns)
                    {
                        value = row[col].ToString();
                        colName = col.ColumnName.ToLower();
                        // The five contact columns are compared in lower case, so the column's
                        // casing in the view does not affect decryption.
                        if (colName.Equals("fnarphone") || colName.Equals("fnarmobilephone") || colName.Equals("fnaremail") || colName.Equals("fnaraddress") || colName.Equals("fnarpostalcode"))
                        {
                            value = this.DataDecrypt(value, isOwnerStore);
                        }
                        if (ctl.Name.Equals(col.ColumnName))
                        {
                            // An empty date stays empty; otherwise the value is parsed and
                            // formatted with the pattern stored in map.
                            if (col.DataType.Equals(typeof(DateTime)))
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = value == "" ? "" : Convert.ToDateTime(value).ToString(map[col.ColumnName].ToString());
                                // A display text longer than 18 counted bytes widens the box to a
                                // full row and puts the raw column value in the tooltip.
                                if (IsNewLine(((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue, 18))
                                {
                                    ctl.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                                    ((UFIDA.Retail.Components.ExTextBox)ctl).ToolTips = row[col].ToString();
                                }
                            }
                            else if (col.DataType.Equals(typeof(decimal)))
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = Tools.GetDblColumnValue(value).ToString(map[col.ColumnName].ToString());
                                if (IsNewLine(((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue, 18))
                                {
                                    ctl.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                                    ((UFIDA.Retail.Components.ExTextBox)ctl).ToolTips = row[col].ToString();
                                }
                            }
                            else
                            {
                                ((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue = value;
                                if (IsNewLine(((UFIDA.Retail.Components.ExTextBox)ctl).ControlValue, 18))
                                {
                                    ctl.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                                    ((UFIDA.Retail.Components.ExTextBox)ctl).ToolTips = value;
                                }
                            }
                        }
                    }
                }
            }

            #endregion
        }

        /// <summary>需要换行返回true</summary>
        private bool IsNewLine(string strValue, int newLineNum)
        {
            // Encodes the string as UTF-16 and counts the nonzero bytes. An ASCII character adds 1
            // and most CJK characters add 2. Eighteen ASCII characters give 18, which does not
            // exceed 18, so the result is false; ten typical CJK characters give about 20, so it
            // is true. The loop stops at the first count above the limit.
            System.Text.UnicodeEncoding strCode = new System.Text.UnicodeEncoding();
            byte[] strByte = strCode.GetBytes(strValue);
            int count = 0;
            bool isNewLine = false;
            for (int i = 0; i < strByte.Length; i++)
            {
                // Compares the byte's text form with "0", which is the same as testing the byte
                // for zero.
                if (!strByte[i].ToString().Equals("0"))
                {
                    count++;
                }
                if (count > newLineNum)
                {
                    isNewLine = true;
                    break;
                }
            }
            return isNewLine;
        }

        //自己创建的控件
        private void CreateControl(string ctlName, string ctlCaption, string ctlFormat, int width)
        {
            // Adds a disabled 23-pixel-high text box. Width code 1 gives half a row and 2 gives a
            // full row; any other code keeps the control's default size. The value is filled later
            // by SetData.
            UFIDA.Retail.Components.ExTextBox exTextBox = new UFIDA.Retail.Components.ExTextBox();
            exTextBox.Name = ctlName;
            exTextBox.Caption = ctlCaption + ":";
            exTextBox.Format = ctlFormat;
            if (width == 1)
            {
                exTextBox.Size = new Size((this.flowLayoutPanel1.Width - 40) / 2, 23);
            }
            else if (width == 2)
            {
                exTextBox.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
            }
            exTextBox.EnableControl = "False";
            this.flowLayoutPanel1.Controls.Add(exTextBox);
        }

        //自己创建的控件
        private void CreateControl(string ctlName, string ctlCaption, string ctlFormat, int width, string strValue)
        {
            UFIDA.Retail.Components.ExTextBox exTextBox = new UFIDA.Retail.Components.ExTextBox();
            exTextBox.Name = ctlName;
            exTextBox.Caption = ctlCaption + ":";
            exTextBox.Format = ctlFormat;
            if (width == 1)
            {
                exTextBox.Size = new Size((this.flowLayoutPanel1.Width - 40) / 2, 23);
            }
            else if (width == 2)
            {
                exTextBox.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
            }
            exTextBox.EnableControl = "False";
            exTextBox.ControlValue = strValue;
            this.flowLayoutPanel1.Controls.Add(exTextBox);
        }

        //根据数据字典的控件
        private void CreateControl(DataRow row, string ctlValue)
        {
            UFIDA.Retail.Components.ExTextBox exTextBox = new UFIDA.Retail.Components.ExTextBox();
            int width = 0;
            exTextBox.Name = row["fchrDicDbName"].ToString() + "Name";
            exTextBox.Caption = row["fchrItem"].ToString() + ":";
            if (Convert.ToBoolean(row["fbitMultiInput"]))
            {
                width = this.flowLayoutPanel1.Width - 36;
            }
            else
            {
                width = (this.flowLayoutPanel1.Width - 40) / 2;
            }
            exTextBox.ControlValue = ctlValue;
            exTextBox.ToolTips = ctlValue;
            exTextBox.Size = new Size(width, 21);
            exTextBox.EnableControl = "False";
            this.flowLayoutPanel1.Controls.Add(exTextBox);
        }
        /// <summary>
        /// 添加备注列表
        /// </summary>
        private void SetdgvRemarkList()
        {
            // Notes are sorted by date and handed to the note control, which then receives the
            // card code it works with.
            StringBuilder sqlStr = new StringBuilder();
            sqlStr.Append("select fdtmNoteDate,fchrNote from VipConsumerNote WITH(NOLOCK) ");
            sqlStr.AppendFormat(" where fchrVipCode='{0}'  order by fdtmNoteDate", SqlQuote(this.vipCode));

            DataSet ds = new DataSet();
            ds = SqlAccess.ExecuteDataset(connectionString, CommandType.Text, sqlStr.ToString());
            uctNote.SetData(ds.Tables[0]);
            uctNote.VipID = this.vipCode;
        }

        /// <summary>新增备注</summary>
        private bool AddVipConsumernote(string noteDate, string note)
        {
            // Returns true when the insert reports at least one affected row.
            StringBuilder t_ssql = new StringBuilder();
            t_ssql.AppendFormat("insert into vipconsumernote ([fchrNoteDate],[fdtmNote],[fchrVipCode]) Values('{0}','{1}','{2}')",
                SqlQuote(noteDate), SqlQuote(note), SqlQuote(this.vipCode));
            if (SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, t_ssql.ToString()) > 0)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Single-letter codes (M, P, Q, T, D, case-sensitive) map to the system money, price,
        /// quantity, date-time and date formats. Any other text is returned unchanged and used as a
        /// literal .NET format, so "yyyy-MM-dd" passes through as is.
        /// </summary>
        public string SysFormat(string format)
        {
            if (format.Equals("M"))
            {
                return SysPara.FormatMoney();
            }
            else if (format.Equals("P"))
            {
                return SysPara.FormatPrice();
            }
            else if (format.Equals("Q"))
            {
                return SysPara.FormatQuantity();
            }
            else if (format.Equals("T"))
            {
                return SysPara.FormatDateTime();
            }
            else if (format.Equals("D"))
            {
                return SysPara.FormatDate();
            }
            return format;
        }
        /// <summary>设置最近一年的时间消费明细列表</summary>
        private void SetdgvConsumeList()
        {
            // The range runs from January 1 of the current year to the last millisecond of today,
            // so it covers the calendar year to date.
            string startTime, endTime;
            DateTime dtNow = System.DateTime.Now;
            startTime = dtNow.Year + "-01-01 0:00:00.000";
            endTime = System.DateTime.Now.ToString("yyyy-MM-dd") + " 23:59:59.999";

            this.uctList.SetData(startTime, endTime);
        }
        #endregion

        #region 窗体事件
        /// <summary>
        /// Forwards the new note and ignores whether the insert succeeded.
        /// </summary>
        private void uctlVIPConsumerNote1_AddNote(string noteDate, string note)
        {
            this.AddVipConsumernote(noteDate, note);
        }

        private void ptbModifyVIP_Click(object sender, EventArgs e)
        {
            // Does the same as the generated Button members: hides the form, edits modally, then
            // reloads values.
            this.Visible = false;
            frmVIPConsumerInfoModify frm = new frmVIPConsumerInfoModify();
            frm.Tag = vipCode;
            frm.ShowDialog(this);
            this.SetData();
            this.Visible = true;
        }

        /// <summary>
        /// Sizes the form to 46% by 72% of the primary working area and pins it to the top-right
        /// corner. A 1920x1040 area gives 883x748 (integer division) at x = 1037. Setting Size here
        /// raises Resize while intTemp is still 0.
        /// </summary>
        private void frmVIPConsumerInfo_Load(object sender, EventArgs e)
        {
            //设置窗体大小
            this.Size = new Size(Screen.PrimaryScreen.WorkingArea.Width * 46 / 100, Screen.PrimaryScreen.WorkingArea.Height * 72 / 100);
            Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - this.Width, 0);
            // Sets the baseline that later Resize events compare against.
            intTemp = this.Width;
            #region "设置Tag传入的参数"
            // Without a Tag nothing is loaded and the form shows empty tabs. A Tag that is not an
            // ArrayList of at least two items makes the cast or the indexing throw.
            if (this.Tag != null)
            {
                ArrayList list = new ArrayList();
                list = (ArrayList)this.Tag;

                if (SysPara.ConnectionString != null)
                {
                    connectionString = SysPara.ConnectionString;
                }
                baseInfoXml = new XmlDocument();
                string fileName = list[1].ToString();
                string vipCode = list[0].ToString();
                // The layout is read from the Receipt folder under the DataPath system parameter,
                // named by the file name with ".xml" added.
                string fullPath = string.Format("{0}\\xml\\Receipt\\{1}.xml", UFIDA.Retail.Common.Tools.GetStringSysPara("DataPath"), fileName);
                baseInfoXml.Load(fullPath);

                // The field must be set before Init, because every query in Init reads it.
                this.vipCode = vipCode;
                Init();
            }
            #endregion
        }

        private void frmVIPConsumerInfo_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Character 27 is Escape. KeyPreview is on, so the form sees the key even when a child
            // control has focus.
            if (e.KeyChar == 27)
            {
                this.Close();
            }
        }

        /// <summary>
        /// Builds a fixed-decimal pattern. "2" gives "#0.00", "0" gives "#0.", and empty or null
        /// gives "#0". Non-numeric text makes Convert.ToInt32 throw.
        /// </summary>
        private string DecimalToFormat(string decimalDigits)
        {
            if (decimalDigits == null || decimalDigits == "")
            {
                return "#0";
            }
            string format = "#0.";
            int nDigits = Convert.ToInt32(decimalDigits);
            for (int i = 0; i < nDigits; i++)
            {
                format += "0";
            }
            return format;
        }
        #endregion

        private void frmVIPConsumerInfo_Activated(object sender, EventArgs e)
        {

        }

        private void frmVIPConsumerInfo_Deactivate(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Note edits are saved as SQL text collected by the note control and run once here when
        /// that text is non-empty. The form is then disposed.
        /// </summary>
        private void frmVIPConsumerInfo_FormClosed(object sender, FormClosedEventArgs e)
        {
            string sql = "";
            sql = uctNote.UpdateSQL;
            if (!sql.Equals(""))
            {
                SqlAccess.ExecuteNonQuery(connectionString, CommandType.Text, sql);
            }
            this.Dispose();
        }

        /// <summary>
        /// Runs when the width did not grow. Each control wider than half the panel becomes a full
        /// row (panel width - 36), and every other control becomes a half row ((width - 40) / 2).
        /// With a 300-pixel panel those are 264 and 130.
        /// </summary>
        private void ExpandReSize()
        {
            foreach (Control ctl in this.flowLayoutPanel1.Controls)
            {
                Size sz = ctl.Size;
                if (sz.Width > this.flowLayoutPanel1.Size.Width / 2)
                {
                    ctl.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                }
                else
                {
                    ctl.Size = new Size((this.flowLayoutPanel1.Width - 40) / 2, 23);
                }
            }
        }

        /// <summary>
        /// Runs when the width grew. The first pass clamps any control wider than the panel to a
        /// full row. The second pass sets controls wider than half the panel but narrower than a
        /// full row to half-row width.
        /// </summary>
        private void ShrinkSize()
        {
            foreach (Control ctl in this.flowLayoutPanel1.Controls)
            {
                Size sz = ctl.Size;
                if (sz.Width > this.flowLayoutPanel1.Size.Width)
                {
                    ctl.Size = new Size(this.flowLayoutPanel1.Width - 36, 23);
                }
            }
            foreach (Control ctl in this.flowLayoutPanel1.Controls)
            {
                Size sz = ctl.Size;
                if (sz.Width > this.flowLayoutPanel1.Size.Width / 2)
                {
                    Size sz2 = ctl.Size;
                    if (sz2.Width < this.flowLayoutPanel1.Size.Width - 36)
                    {
                        ctl.Size = new Size((this.flowLayoutPanel1.Width - 40) / 2, 23);
                    }
                }
            }

        }

        private void frmVIPConsumerInfo_Resize(object sender, EventArgs e)
        {
            // The direction is judged against the width stored on the previous event, and that
            // width is updated afterwards.
            if (this.Width > this.intTemp)
            {
                ShrinkSize();
            }
            else
            {
                ExpandReSize();
            }
            intTemp = this.Width;
        }

        /// <summary>
        /// Shows the note control and hides its button. The bottom strip is hidden when the list is
        /// also showing or its button is already hidden.
        /// </summary>
        private void btNote_Click(object sender, EventArgs e)
        {
            this.uctNote.Visible = true;
            this.btNote.Visible = false;
            if (this.uctList.Visible)
            {
                this.plDipay.Visible = false;
            }
            if (!this.btList.Visible)
            {
                this.plDipay.Visible = false;
            }
            if (!this.plDipay.Visible)
            {
                this.AllDisplay();
            }
        }

        /// <summary>
        /// Mirror of btNote_Click for the consumption list.
        /// </summary>
        private void btList_Click(object sender, EventArgs e)
        {
            this.uctList.Visible = true;
            this.btList.Visible = false;
            if (this.uctNote.Visible)
            {
                this.plDipay.Visible = false;
            }
            if (!this.btNote.Visible)
            {
                this.plDipay.Visible = false;
            }
            if (!this.plDipay.Visible)
            {
                this.AllDisplay();
            }
        }

        /// <summary>
        /// For the customer's own store, the stored text is returned as is. Otherwise it is
        /// decrypted, and any exception returns the input unchanged, so plain values that fail to
        /// decrypt still display.
        /// </summary>
        private string DataDecrypt(string password, bool isOwnerStore)
        {
            string encryptedStr = password;
            if (isOwnerStore)
            {
                return encryptedStr;
            }
            try
            {
                encryptedStr = DESCryptoServiceHelper.Decrypt(password);
            }
            catch
            {
                encryptedStr = password;
            }
            return encryptedStr;
        }
        /// <summary>
        /// True when the card's consumer record belongs to a store listed in StoreDefine; this is
        /// the same count as the second query in IsModify.
        /// </summary>
        private bool IsOwnerStore()
        {
            string strSQL = "";
            int count = 0;
            Boolean isOwnerStore = false;
            strSQL = string.Format("select count(*) from VIPConsumer WITH(NOLOCK)  where fchrStoreid in( select fchrStoredefineId from  dbo.StoreDefine WITH(NOLOCK)) and fchrvipconsumerid in (select fchrvipconsumerid from dbo.VipCodeCollate  WITH(NOLOCK) where fchrvipcode='{0}')", SqlQuote(vipCode));

            count = (int)SqlAccess.ExecuteScalar(SysPara.ConnectionString, CommandType.Text, strSQL);
            if (count > 0)
            {
                isOwnerStore = true;
            }
            else
            {
                isOwnerStore = false;
            }
            return isOwnerStore;
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside a quoted SQL literal: a'b becomes
        /// a''b. Null returns null, which string.Format renders as empty text.
        /// </summary>
        private static string SqlQuote(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        private void uctList_DisplayEvent(object sender, gerenalEventAgrs e)
        {

        }

        private void uctNote_DisplayEvent(object sender, UFIDA.Retail.Components.gerenalEventAgrs e)
        {
        }

        private void AllDisplay()
        {
        }

        #region implements

        /// <summary>
        /// Replaces the designer's captions with resource strings and must run after
        /// InitializeComponent.
        /// </summary>
        private void ApplyUIText()
        {
            btNote.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_btNote_Text;
            btList.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_btList_Text;
            tabPage1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_tabPage1_Text;
            tabPage2.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_tabPage2_Text;
            tabPage3.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_tabPage3_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_frmVIPConsumerInfo_Text;

        }


        #endregion

        /// <summary>
        /// Disposes the designer container and then the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code


        /// <summary>
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmVIPConsumerInfo));
			this.ptbModifyVIP = new System.Windows.Forms.PictureBox();
			this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
			this.plDipay = new System.Windows.Forms.FlowLayoutPanel();
			this.btNote = new System.Windows.Forms.Button();
			this.btList = new System.Windows.Forms.Button();
			this.grbUserDef = new System.Windows.Forms.GroupBox();
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.tabPage1 = new System.Windows.Forms.TabPage();
			this.tabPage2 = new System.Windows.Forms.TabPage();
			this.uctList = new UControlVIPConsumeList();
			this.tabPage3 = new System.Windows.Forms.TabPage();
			this.uctNote = new UControlVIPConsumerNote();
			((System.ComponentModel.ISupportInitialize)(this.ptbModifyVIP)).BeginInit();
			this.plDipay.SuspendLayout();
			this.grbUserDef.SuspendLayout();
			this.tabControl1.SuspendLayout();
			this.tabPage1.SuspendLayout();
			this.tabPage2.SuspendLayout();
			this.tabPage3.SuspendLayout();
			this.SuspendLayout();
			// 
			// ptbModifyVIP
			// 
			this.ptbModifyVIP.Image = ((System.Drawing.Image)(resources.GetObject("ptbModifyVIP.Image")));
			this.ptbModifyVIP.Location = new System.Drawing.Point(3, 3);
			this.ptbModifyVIP.Name = "ptbModifyVIP";
			this.ptbModifyVIP.Size = new System.Drawing.Size(17, 14);
			this.ptbModifyVIP.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
			this.ptbModifyVIP.TabIndex = 25;
			this.ptbModifyVIP.TabStop = false;
			this.ptbModifyVIP.Click += new System.EventHandler(this.ptbModifyVIP_Click);
			// 
			// flowLayoutPanel1
			// 
			this.flowLayoutPanel1.AutoScroll = true;
			this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.flowLayoutPanel1.Location = new System.Drawing.Point(3, 17);
			this.flowLayoutPanel1.Name = "flowLayoutPanel1";
			this.flowLayoutPanel1.Size = new System.Drawing.Size(357, 449);
			this.flowLayoutPanel1.TabIndex = 4;
			// 
			// plDipay
			// 
			this.plDipay.Controls.Add(this.btNote);
			this.plDipay.Controls.Add(this.btList);
			this.plDipay.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.plDipay.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
			this.plDipay.Location = new System.Drawing.Point(0, 500);
			this.plDipay.Name = "plDipay";
			this.plDipay.Size = new System.Drawing.Size(377, 30);
			this.plDipay.TabIndex = 12;
			this.plDipay.Visible = false;
			// 
			// btNote
			// 
			this.btNote.Location = new System.Drawing.Point(287, 3);
			this.btNote.Name = "btNote";
			this.btNote.Size = new System.Drawing.Size(87, 23);
			this.btNote.TabIndex = 0;
			this.btNote.Text = "显示备注信息";
			this.btNote.UseVisualStyleBackColor = true;
			this.btNote.Visible = false;
			this.btNote.Click += new System.EventHandler(this.btNote_Click);
			// 
			// btList
			// 
			this.btList.Location = new System.Drawing.Point(191, 3);
			this.btList.Name = "btList";
			this.btList.Size = new System.Drawing.Size(90, 23);
			this.btList.TabIndex = 1;
			this.btList.Text = "显示消费明细";
			this.btList.UseVisualStyleBackColor = true;
			this.btList.Visible = false;
			this.btList.Click += new System.EventHandler(this.btList_Click);
			// 
			// grbUserDef
			// 
			this.grbUserDef.Controls.Add(this.flowLayoutPanel1);
			this.grbUserDef.Dock = System.Windows.Forms.DockStyle.Fill;
			this.grbUserDef.Location = new System.Drawing.Point(3, 3);
			this.grbUserDef.Name = "grbUserDef";
			this.grbUserDef.Size = new System.Drawing.Size(363, 469);
			this.grbUserDef.TabIndex = 14;
			this.grbUserDef.TabStop = false;
			// 
			// tabControl1
			// 
			this.tabControl1.Controls.Add(this.tabPage1);
			this.tabControl1.Controls.Add(this.tabPage2);
			this.tabControl1.Controls.Add(this.tabPage3);
			this.tabControl1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabControl1.Location = new System.Drawing.Point(0, 0);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(377, 500);
			this.tabControl1.TabIndex = 15;
			// 
			// tabPage1
			// 
			this.tabPage1.Controls.Add(this.grbUserDef);
			this.tabPage1.Location = new System.Drawing.Point(4, 21);
			this.tabPage1.Name = "tabPage1";
			this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
			this.tabPage1.Size = new System.Drawing.Size(369, 475);
			this.tabPage1.TabIndex = 0;
			this.tabPage1.Text = "基本信息";
			this.tabPage1.UseVisualStyleBackColor = true;
			// 
			// tabPage2
			// 
			this.tabPage2.Controls.Add(this.uctList);
			this.tabPage2.Location = new System.Drawing.Point(4, 21);
			this.tabPage2.Name = "tabPage2";
			this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
			this.tabPage2.Size = new System.Drawing.Size(369, 475);
			this.tabPage2.TabIndex = 1;
			this.tabPage2.Text = "消费明细";
			this.tabPage2.UseVisualStyleBackColor = true;
			// 
			// uctList
			// 
			this.uctList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.uctList.Location = new System.Drawing.Point(3, 3);
			this.uctList.Name = "uctList";
			this.uctList.Size = new System.Drawing.Size(363, 469);
			this.uctList.TabIndex = 13;
			this.uctList.vipCode = null;
			this.uctList.DisplayEvent += new UFIDA.Retail.Components.CustomEventHandler(this.uctList_DisplayEvent);
			// 
			// tabPage3
			// 
			this.tabPage3.Controls.Add(this.uctNote);
			this.tabPage3.Location = new System.Drawing.Point(4, 21);
			this.tabPage3.Name = "tabPage3";
			this.tabPage3.Padding = new System.Windows.Forms.Padding(3);
			this.tabPage3.Size = new System.Drawing.Size(369, 475);
			this.tabPage3.TabIndex = 2;
			this.tabPage3.Text = "备注信息";
			this.tabPage3.UseVisualStyleBackColor = true;
			// 
			// uctNote
			// 
			this.uctNote.Dock = System.Windows.Forms.DockStyle.Fill;
			this.uctNote.IsUpdate = false;
			this.uctNote.Location = new System.Drawing.Point(3, 3);
			this.uctNote.Name = "uctNote";
			this.uctNote.Size = new System.Drawing.Size(363, 469);
			this.uctNote.TabIndex = 9;
			this.uctNote.VipID = "";
			this.uctNote.DisplayEvent += new UFIDA.Retail.Components.CustomEventHandler(this.uctNote_DisplayEvent);
			// 
			// frmVIPConsumerInfo
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Control;
			this.ClientSize = new System.Drawing.Size(377, 530);
			this.Controls.Add(this.tabControl1);
			this.Controls.Add(this.plDipay);
			this.Cursor = System.Windows.Forms.Cursors.Hand;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmVIPConsumerInfo";
			this.ShowIcon = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Text = "会员信息";
			this.Deactivate += new System.EventHandler(this.frmVIPConsumerInfo_Deactivate);
			this.Load += new System.EventHandler(this.frmVIPConsumerInfo_Load);
			this.Activated += new System.EventHandler(this.frmVIPConsumerInfo_Activated);
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmVIPConsumerInfo_FormClosed);
			this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.frmVIPConsumerInfo_KeyPress);
			this.Resize += new System.EventHandler(this.frmVIPConsumerInfo_Resize);
			((System.ComponentModel.ISupportInitialize)(this.ptbModifyVIP)).EndInit();
			this.plDipay.ResumeLayout(false);
			this.grbUserDef.ResumeLayout(false);
			this.tabControl1.ResumeLayout(false);
			this.tabPage1.ResumeLayout(false);
			this.tabPage2.ResumeLayout(false);
			this.tabPage3.ResumeLayout(false);
			this.ResumeLayout(false);

        }
        #endregion
    }
}
