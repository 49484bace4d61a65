/*
 * Prepares the retail receipt form from an XML template: GetXmlDocument builds or rebuilds a local
 * working copy of the template, brings its user-defined item and VIP columns in line with the
 * RMUserDefBase table, then loads the copy into the shared xmlDoc. IniEntity, InitGridView,
 * IniLogo and SaveShowStockQuantity all read that shared xmlDoc. They need it loaded first, either
 * by GetXmlDocument or through the XMLDocm setter. The two column-sync methods edit and save the
 * file on disk before xmlDoc.Load reads it. The rest of the code builds the grid columns and
 * styling, the message-box definitions, the discount object and the header logo from the loaded
 * document.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.BankPosInterface;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Discount;
using UFIDA.Retail.GatheringReceipt;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.NPos;
using UFIDA.Retail.ReadCardEquipment;
using UFIDA.Retail.Utility;
using UFIDA.Retail.VipDoWith;
using UFIDA.Retail.WebServiceAgent;

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// 零售开单窗体
    /// </summary>
    public partial class FormRetail : System.Windows.Forms.Form, ICheckableForm, IDataWindow
    {
        #region  根据ID，生成XML格式的document文件
        /// <summary>
        /// 打开时生成XML格式
        /// </summary>
        private bool GetXmlDocument(string templateID, int errNum)
        {
            // Tools.GetTemplateFile turns this ID into the file name of the local working
            // template. That working copy is the file that gets edited and loaded. templateID
            // names the default template the copy is made from.
            string bizObjectID = "单据_零售单模板";
            //处理模板
            try
            {
                // Set to true whenever the working copy is missing or deleted here, because a
                // fresh copy is then made. After loading, the language resource file is applied to
                // it and saved. An existing copy is loaded as it stands.
                bool existResMap = false;
                // Path of the working template, under DataPath\xml\Receipt, named by the result of
                // Tools.GetTemplateFile.
                string tempDefinateFile = string.Format("{0}\\xml\\Receipt\\{1}.xml",
                Tools.GetStringSysPara("DataPath"), Tools.GetTemplateFile(bizObjectID));
                if (!File.Exists(tempDefinateFile))
                {
                    existResMap = true;
                }
                //默认模板文件路径
                string templateFile = string.Format("{0}\\xml\\Receipt\\{1}.xml",
               Tools.GetStringSysPara("DataPath"), templateID);;
                //需要重建当前使用模板
                if (errNum == 1)
                {
                    //删除本地需要再次生成的可使用xml
                    if (File.Exists(tempDefinateFile))
                    {
                        // The old copy is deleted first because File.Copy without the overwrite
                        // flag throws when the target exists. The catch below would then turn that
                        // into a false return.
                        File.Delete(tempDefinateFile);
                        existResMap = true;
                    }
                    //重建本地可使用的模板:1，通过临时模板重建可使用模板;2，当无临时模板的时候，通过默认模板重建可使用模板
                    templateFile = string.Format("{0}\\xml\\Receipt\\单据_零售单临时模板.xml",
               Tools.GetStringSysPara("DataPath"));
                    // The temporary template path is passed through Tools.GetTemplateFileFullName.
                    // If the resolved file exists it becomes the copy source; otherwise the
                    // default template named by templateID is used.
                    templateFile = Tools.GetTemplateFileFullName(templateFile);
                    if (File.Exists(templateFile))
                    {
                        // The copy and its source both get Normal attributes, so later Save and
                        // Delete calls on the copy are not blocked by a read-only flag carried
                        // over from the source.
                        File.Copy(templateFile, tempDefinateFile);
                        File.SetAttributes(tempDefinateFile, FileAttributes.Normal);
                        File.SetAttributes(templateFile, FileAttributes.Normal);
                    }
                    //临时模板不存在的情况
                    else
                    {
                        //默认模板文件路径
                        templateFile = string.Format("{0}\\xml\\Receipt\\{1}.xml",
               Tools.GetStringSysPara("DataPath"), templateID);
                        // If the default template is missing as well, File.Copy throws and the
                        // method returns false with the working copy already deleted.
                        File.Copy(templateFile, tempDefinateFile);
                        File.SetAttributes(tempDefinateFile, FileAttributes.Normal);
                        File.SetAttributes(templateFile, FileAttributes.Normal);
                    }
                }
                //使用缺省模板：不考虑临时模板，直接删除本地已经生成的可使用模板，按默认模板重新生成
                if (errNum == 2)
                {
                    // errNum 2 skips the temporary template. templateFile still holds the default
                    // path built above, because the errNum 1 branch did not run.
                    if (File.Exists(tempDefinateFile))
                    {
                        File.Delete(tempDefinateFile);
                        existResMap = true;
                    }
                    // Copies the default template over the path the old working copy was just
                    // deleted from.
                    File.Copy(templateFile, tempDefinateFile);
                    File.SetAttributes(tempDefinateFile, FileAttributes.Normal);
                    File.SetAttributes(templateFile, FileAttributes.Normal);

                }
                //初始化可以编辑的能力
                if (!File.Exists(tempDefinateFile))
                {
                    // For any errNum other than 1 or 2, this is the only copy step, and it runs
                    // only when no working copy exists. Example: with errNum 0 and the file
                    // present, nothing is copied, existResMap stays false, and the file is loaded
                    // unchanged. After errNum 1 or 2 the file already exists, so this step is
                    // skipped.
                    File.Copy(templateFile, tempDefinateFile);
                    File.SetAttributes(tempDefinateFile, FileAttributes.Normal);
                    File.SetAttributes(templateFile, FileAttributes.Normal);
                }
                //设置模板中用户自定义属性是否可用，由单据设置中可用性控制
                this.SetItemDefColumn(tempDefinateFile);
                //设置模板中用户自定义信息在屏幕上的显示属性
                this.SetVIPFreeUsedColumn(tempDefinateFile);
                // SetItemDefColumn and SetVIPFreeUsedColumn each load, edit and save the file on
                // disk. Loading only after both calls makes their changes appear in xmlDoc.
                xmlDoc.Load(tempDefinateFile);
                if (existResMap)
                {
                    // The resource file is looked up from templateFile, the source that was copied
                    // (temporary or default), and the UICultureName culture. Saving keeps the
                    // applied resources in the working copy, so later opens that find the file
                    // skip this step.
                    Tools.ApplyXmlResource(xmlDoc,
                  Tools.GetResFile(templateFile, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                    xmlDoc.Save(tempDefinateFile);
                }

                // Gives objMdlDisInfo the discount node and writes the working file path into the
                // "路径" attribute of "现场折扣". This ties the discount settings to the same file.
                objMdlDisInfo.DisXmlNode = xmlDoc.SelectSingleNode("Root/折扣");
                objMdlDisInfo.SetDisNodeAttributeValue("现场折扣", "路径", tempDefinateFile);
                //添加“是否计重”项
                XmlNode fbitReadDigitalScaleNode = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem/Member[@MappingName='fbitReadDigitalScale']");
                // Only templates without a fbitReadDigitalScale member reach this branch. The
                // member is appended and the file saved at once, so later loads find it and skip
                // the branch.
                if (fbitReadDigitalScaleNode == null)
                {
                    XmlNode subsidiaryNode = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");
                    XmlElement ElmFrontDiscountCountItem = xmlDoc.CreateElement("Member");
                    //属性 IsDisplay			 ==		0不加载当前行
                    XmlAttribute ndIsDisplay = xmlDoc.CreateAttribute("IsDisplay");
                    // IsDisplay and IsInGrid are set to "0" while IsConfig is "1", the same
                    // attribute set the column-sync methods read and change.
                    ndIsDisplay.Value = "0";
                    ElmFrontDiscountCountItem.Attributes.Append(ndIsDisplay);

                    //属性 IsInGrid				后台网格中显示
                    XmlAttribute ndIsInGrid = xmlDoc.CreateAttribute("IsInGrid");
                    ndIsInGrid.Value = "0";
                    ElmFrontDiscountCountItem.Attributes.Append(ndIsInGrid);

                    //属性 IsConfig				会随着【单据设置】（其他定义信息）的操作而改变
                    //0是指会删除
                    XmlAttribute ndConfig = xmlDoc.CreateAttribute("IsConfig");
                    ndConfig.Value = "1";
                    ElmFrontDiscountCountItem.Attributes.Append(ndConfig);

                    //属性 Order				项目序号
                    XmlAttribute ndOrder = xmlDoc.CreateAttribute("Order");
                    ndOrder.Value = "900";
                    ElmFrontDiscountCountItem.Attributes.Append(ndOrder);

                    //属性 DataType				数据类型
                    XmlAttribute ndDataType = xmlDoc.CreateAttribute("DataType");
                    ndDataType.Value = "string";
                    ElmFrontDiscountCountItem.Attributes.Append(ndDataType);

                    //属性 Align				行头显示对齐方式
                    XmlAttribute ndAlign = xmlDoc.CreateAttribute("Align");
                    ndAlign.Value = "Right";
                    ElmFrontDiscountCountItem.Attributes.Append(ndAlign);

                    //属性 Width				列宽
                    XmlAttribute ndWidth = xmlDoc.CreateAttribute("Width");
                    ndWidth.Value = "70";
                    ElmFrontDiscountCountItem.Attributes.Append(ndWidth);

                    //属性 Format				显示格式
                    XmlAttribute ndFormat = xmlDoc.CreateAttribute("Format");
                    ndFormat.Value = "";
                    ElmFrontDiscountCountItem.Attributes.Append(ndFormat);

                    //属性 Conditions			控件类型和取值范围
                    XmlAttribute ndConditions = xmlDoc.CreateAttribute("Conditions");
                    ndConditions.Value = "";
                    ElmFrontDiscountCountItem.Attributes.Append(ndConditions);

                    //属性 Caption				显示标题
                    XmlAttribute ndCaption = xmlDoc.CreateAttribute("Caption");
                    ndCaption.Value = "是否计重";
                    ElmFrontDiscountCountItem.Attributes.Append(ndCaption);

                    //属性 MappingName			列代号
                    XmlAttribute ndMapping = xmlDoc.CreateAttribute("MappingName");
                    ndMapping.Value = "fbitReadDigitalScale";
                    ElmFrontDiscountCountItem.Attributes.Append(ndMapping);

                    // Appended as the last child of SingleItem. InitGridView walks these children
                    // in order, so this member becomes the last grid column.
                    subsidiaryNode.AppendChild(ElmFrontDiscountCountItem);
                    xmlDoc.Save(tempDefinateFile);
                }

                // Root/ShowStockQuantity must exist with a Value attribute. Otherwise the
                // attribute access throws and the method returns false, although all file work
                // above has already happened.
                XmlNode newnode = xmlDoc.SelectSingleNode("Root/ShowStockQuantity");
                showStocuQuantity = Tools.GetBoolColumnValue(newnode.Attributes["Value"].Value);
                return true;
            }
            catch
            {
                // Any failure here gives false, whether from file IO, XML parsing or a missing
                // node. The caller gets no detail, and files changed before the failure stay
                // changed.
                return false;
            }
        }

        /// <summary>
        /// Calls objMdlDisInfo.CreateNewMdlDisInfo(true) first, then writes showStocuQuantity into
        /// the node as "True" or "False" via bool.ToString. The whole xmlDoc is then saved to the
        /// fixed name 单据_零售单模板.xml under DataPath\xml\Receipt. GetXmlDocument builds its path
        /// through Tools.GetTemplateFile instead.
        /// </summary>
        public void SaveShowStockQuantity()
        {
            objMdlDisInfo.CreateNewMdlDisInfo(true);
            XmlNode xndShowStockQuantity = xmlDoc.SelectSingleNode("Root/ShowStockQuantity");
            xndShowStockQuantity.Attributes["Value"].Value = showStocuQuantity.ToString();
            xmlDoc.Save(string.Format("{0}\\xml\\Receipt\\单据_零售单模板.xml", Tools.GetStringSysPara("DataPath")));
        }
        #endregion

        #region 初始化单据抬头公司Logo图片

        /// <summary>
        /// 加载过程中，初始化单据Logo图片
        /// </summary>
        /// <remarks>
        /// 1、由【模板XML 抬头的公司Logo】的属性【图片是否为缺省图片】控制，
        /// 若为缺省图片则加载软件内置的缺省图片（根据用户当前使用的界面语言选择中文或英文图片）
        /// 若为自定义图片则调用【自定义Logo】代码编写的方法（方法内加载的是数据路径下的logo.jpg格式的图片）
        /// 2、logo.jpg 来源于【配送】-【公司商标修改】上传的文件
        /// </remarks>
        public void IniLogo()
        {
            // Without a CorpLogo node the picture box is left as it is.
            XmlNode node = xmlDoc.SelectSingleNode("Root/CorpLogo");
            if (node != null)
            {
                string isDefaultLogo = node.Attributes["IsDefaultLogo"].Value;

                // Case-sensitive match on "True". Any other value, such as "true" or "1", takes
                // the custom-image branch.
                if (isDefaultLogo.Equals("True"))
                {
                    //如选择系统缺省图片 
                    System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"));
                    // The culture name is uppercased and compared to "ZH-CN". Every other UI
                    // culture gets the English image.
                    string sFilename = ci.Name.ToUpper() == "ZH-CN" ? "Comlogo_Ch.png" : "Comlogo_En.png";
                    LogoPic.Image = RetailTools.GetImage(sFilename);
                    // Only the built-in image resizes the picture box to match the image. The
                    // custom branch leaves the box size alone, and its image is always drawn at
                    // 116×57.
                    LogoPic.Height = LogoPic.Image.Height;
                    LogoPic.Width = LogoPic.Image.Width;
                    return;
                }
                else
                {
                    //如选择自定义，则使用自定义图片
                    var bmp = MakeLogoPic();
                    //自定义图片
                    if (bmp != null)
                    {
                        // When MakeLogoPic returns null, the image already in LogoPic stays.
                        this.LogoPic.Image = bmp;
                    }
                }
            }
        }
        /// <summary>
        /// 自定义Logo：Logo获取方式
        /// </summary>
        /// <returns>图片对象</returns>
        /// <remarks>
        /// 此方法可以由客户进行编写 
        /// </remarks>
        private Image MakeLogoPic()
        {
            Image img = null;
            //获取公司商标地址
            string logoFile = Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA", "Images");
            logoFile = string.Format("{0}\\{1}.jpg", logoFile, "CorpLogo");
            try
            {
                //公司商标存在
                if (File.Exists(logoFile))
                {
                    //加载图片
                    FileStream fsPic = new FileStream(logoFile, FileMode.Open);
                    //图片
                    System.Drawing.Image myImage = Image.FromStream(fsPic);
                    // The stream is closed before any drawing, and all drawing below uses this
                    // clone rather than the image read from the stream.
                    var myAdjImage = myImage.Clone() as Image;
                    fsPic.Close();
                    // The source rectangle is the whole original image and the target is fixed at
                    // 116×57, so the logo is stretched to that size whatever its aspect ratio.
                    // Example: 232×114 shrinks by half on both axes, while 200×200 is squeezed to
                    // 116 wide and 57 high.
                    int newHeight = 57;//Logo高度（根据后台图片实际写死，请勿修改图片框大小）
                    int orgHeight = myAdjImage.Height;//商标图片实际高度（px)
                    int orgWidth = myAdjImage.Width;//商标图片实际宽度
                    int orgLeft = 0; //商标图片裁剪起点X
                    int orgTop = 0;//商标图片裁剪起点Y
                    int newWidth = 116;//调整至窗体Logo宽度

                    // New bitmap cleared to transparent, so a logo with transparent pixels keeps
                    // them.
                    Image b = new Bitmap(newWidth, newHeight);
                    Graphics g = Graphics.FromImage(b);

                    //设置高质量插值法
                    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
                    //设置高质量,低速度呈现平滑程度
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

                    // 清空画布并以透明背景色填充
                    g.Clear(Color.Transparent);

                    // 在指定位置并且按指定大小绘制原图片的指定部分
                    g.DrawImage(myAdjImage, new Rectangle(0, 0, newWidth, newHeight),
                        new Rectangle(orgLeft, orgTop, orgWidth, orgHeight),
                        GraphicsUnit.Pixel);
                    img = b;
                }
                else
                {
                    // A missing logo file gives null, so IniLogo leaves the current image in
                    // place.
                    img = null;
                }
            }
            catch
            {
                // Any failure reading or drawing the image also gives null instead of an
                // exception.
                img = null;
            }
            return img;
        }
        #endregion

        /// <summary>
        /// 在载入XMl模板之后设置Item中定义属性是否可见，因为有的属性类型未开启，但是XML中仍旧被定义
        /// </summary>
        private void SetItemDefColumn(string templateFile)
        {
            // The file is loaded, changed in memory by the XmlDocument overload, and written back.
            // Load errors are not caught here and reach GetXmlDocument's catch. Save errors are
            // swallowed, so the file then stays unchanged.
            XmlDocument templateFileDocument = new XmlDocument();
            templateFileDocument.Load(templateFile);
            //用销售单据设置的item定义可用性来控制Item定义的可用性
            templateFileDocument = SetItemDefColumn(templateFileDocument);
            try
            {
                templateFileDocument.Save(templateFile);
            }
            catch
            {
            }
        }


        /// <summary>
        /// 根据Item档案的订单类型的控制方法
        /// 如果Item档案定义中使用，「单据设置」定义项目窗体中ItemDefinde是用，则不需要修改XML
        /// 如果Item档案定义中使用，窗体中是不用，需要把XMLDEFINE属性值设置为使用
        /// 如果Item档案定义中不用，窗体中是使用，需要把XMLDEFINE属性值设置为不用
        /// </summary>
        /// <param name="itemDefColumnNode">原来的itemDefColumnNode</param>
        /// <returns>修改后的XMLNODE</returns>
        public XmlDocument SetItemDefColumn(XmlDocument itemDefColumnNode)
        {
            // Only SingleItem members whose lowercased MappingName contains "fchritemcdef" are
            // changed. An enabled row (fbitUsed=1 and fbitInputList=1) matching a member with
            // IsConfig false shows it, with its caption from fchrItem. Otherwise a disabled row
            // matching a member with IsConfig true hides it. Example: member "fchrItemcDef1" with
            // IsConfig "0" and row "FCHRITEMCDEF1" in the enabled set becomes IsConfig="1",
            // IsDisplay="1". A member already configured and still enabled keeps its old caption.
            XmlNode templateFileRoot = itemDefColumnNode.SelectSingleNode("Root/开单实体区/SingleItem");
            DataTable myConfigItemDefColumn = this.GetItemDefTableColumn();
            DataTable myNotConfigItemDefColumn = this.GetNotItemDefTableColumn();
            string cnName = "";
            bool userConfig = false;
            string ItemDefineString = "fchritemcdef";
            string mappingName = "";
            bool findFlag = false;
            string dbName = "";
            for (int childNodesIndex = 0; childNodesIndex < templateFileRoot.ChildNodes.Count; childNodesIndex++)
            {
                // Every child of SingleItem must carry MappingName and IsConfig. A changed child
                // must also carry Caption and IsDisplay, or the attribute access throws.
                mappingName = templateFileRoot.ChildNodes[childNodesIndex].Attributes["MappingName"].Value.ToLower();
                userConfig = Tools.GetBoolColumnValue(templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value);
                findFlag = false;
                // Substring test picks the candidate members. The match against the database below
                // is an exact, case-insensitive name comparison.
                if (mappingName.Contains(ItemDefineString))
                {
                    for (int defTableColumn = 0; defTableColumn < myConfigItemDefColumn.Rows.Count; defTableColumn++)
                    {
                        dbName = myConfigItemDefColumn.Rows[defTableColumn]["fchrDicDbName"].ToString().ToLower();
                        cnName = myConfigItemDefColumn.Rows[defTableColumn]["fchrItem"].ToString();
                        if (dbName.Equals(mappingName))
                        {
                            if (!userConfig)
                            {
                                findFlag = true;
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["Caption"].Value = cnName;
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value = "1";
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsDisplay"].Value = "1";
                                break;
                            }
                        }
                    }
                    // findFlag is true only when the enabled pass changed the member. Otherwise
                    // the disabled set is checked.
                    if (!findFlag)//根据备用字段文档均未在itemDefColumn中找到定义时
                    {
                        for (int defTableColumn = 0; defTableColumn < myNotConfigItemDefColumn.Rows.Count; defTableColumn++)
                        {
                            dbName = myNotConfigItemDefColumn.Rows[defTableColumn]["fchrDicDbName"].ToString().ToLower();
                            if (dbName.Equals(mappingName))
                            {
                                if (userConfig)
                                {
                                    findFlag = true;
                                    templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value = "0";
                                    templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsDisplay"].Value = "0";
                                    break;
                                }
                            }
                        }
                    }
                }


            }
            // The document passed in is changed in place and returned as the same object.
            return itemDefColumnNode;
        }

        /// <summary>
        /// 获取fbitUsed =0 or fbitInputList=0的商品未启用的列
        /// </summary>
        /// <returns></returns>
        private DataTable GetNotItemDefTableColumn()
        {
            // The two queries split product columns by their flags: here either flag is 0, in
            // GetItemDefTableColumn both are 1. A row with non-null flags lands in only one of the
            // two sets.
            DataTable myItemDefColumn = new System.Data.DataTable();
            try
            {
                string access = SysPara.GetSysPara("SysConn").ToString();
                string SelectItemDefColumn = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 0 or fbitInputList=0) AND fchrClass='商品'";
                DataSet myDataSet = SqlAccess.ExecuteDataset(access, CommandType.Text, SelectItemDefColumn);
                if (myDataSet.Tables.Count > 0)
                {
                    myItemDefColumn = myDataSet.Tables[0];
                }
            }
            catch
            {
                // On any database error an empty table comes back, so no member matches and
                // nothing is changed.
                myItemDefColumn = new System.Data.DataTable();
            }
            return myItemDefColumn;
        }

        /// <summary>
        /// 获取有设置的列
        /// </summary>
        /// <returns></returns>
        private DataTable GetItemDefTableColumn()
        {
            // Enabled product columns: both fbitUsed and fbitInputList are 1. Error handling
            // matches GetNotItemDefTableColumn.
            DataTable myItemDefColumn = new System.Data.DataTable();
            try
            {
                string access = SysPara.GetSysPara("SysConn").ToString();
                string SelectItemDefColumn = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 1) AND fbitInputList=1 AND fchrClass='商品'";
                DataSet myDataSet = SqlAccess.ExecuteDataset(access, CommandType.Text, SelectItemDefColumn);
                if (myDataSet.Tables.Count > 0)
                {
                    myItemDefColumn = myDataSet.Tables[0];
                }
            }
            catch
            {
                myItemDefColumn = new System.Data.DataTable();
            }
            return myItemDefColumn;
        }


        /// <summary>
        /// Applies the same show/hide rules as SetItemDefColumn to Root/VipConsumer/BaseInfo. It
        /// picks members whose MappingName contains "fchrvipcusdefine" and uses the VIP tables,
        /// which filter on fbitUsed only. Load and the node walk are outside the try, so a missing
        /// BaseInfo node or attribute throws to GetXmlDocument. Only Save errors are swallowed
        /// here.
        /// </summary>
        private void SetVIPFreeUsedColumn(string templateFile)
        {
            XmlDocument templateFileDocument = new XmlDocument();
            templateFileDocument.Load(templateFile);

            XmlNode templateFileRoot = templateFileDocument.SelectSingleNode("Root/VipConsumer/BaseInfo");
            DataTable myConfigItemDefColumn = this.GetVipFreeUsedColumn();
            DataTable myNotConfigItemDefColumn = this.GetNotVipFreeUsedColumn();
            ;
            string cnName = "";
            bool userConfig = false;
            string ItemDefineString = "fchrvipcusdefine";
            string mappingName = "";
            bool findFlag = false;
            string dbName = "";
            for (int childNodesIndex = 0; childNodesIndex < templateFileRoot.ChildNodes.Count; childNodesIndex++)
            {
                mappingName = templateFileRoot.ChildNodes[childNodesIndex].Attributes["MappingName"].Value.ToLower();
                userConfig = Tools.GetBoolColumnValue(templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value);
                findFlag = false;
                if (mappingName.Contains(ItemDefineString))
                {
                    for (int defTableColumn = 0; defTableColumn < myConfigItemDefColumn.Rows.Count; defTableColumn++)
                    {
                        dbName = myConfigItemDefColumn.Rows[defTableColumn]["fchrDicDbName"].ToString().ToLower();
                        cnName = myConfigItemDefColumn.Rows[defTableColumn]["fchrItem"].ToString();
                        if (dbName.Equals(mappingName))
                        {
                            if (!userConfig)
                            {
                                findFlag = true;
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["Caption"].Value = cnName;
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value = "1";
                                templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsDisplay"].Value = "1";
                                break;
                            }
                        }
                    }
                    if (!findFlag)//根据备用字段文档均未在itemDefColumn中找到定义时
                    {
                        for (int defTableColumn = 0; defTableColumn < myNotConfigItemDefColumn.Rows.Count; defTableColumn++)
                        {
                            dbName = myNotConfigItemDefColumn.Rows[defTableColumn]["fchrDicDbName"].ToString().ToLower();
                            if (dbName.Equals(mappingName))
                            {
                                if (userConfig)
                                {
                                    findFlag = true;
                                    templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsConfig"].Value = "0";
                                    templateFileRoot.ChildNodes[childNodesIndex].Attributes["IsDisplay"].Value = "0";
                                    break;
                                }
                            }
                        }
                    }
                }


            }

            try
            {
                templateFileDocument.Save(templateFile);
            }
            catch
            {
            }
        }

        /// <summary>
        /// VIP columns with fbitUsed = 1. Any database error gives an empty table, which leaves
        /// every VIP member unchanged.
        /// </summary>
        private DataTable GetVipFreeUsedColumn()
        {
            DataTable myItemDefColumn = new System.Data.DataTable();
            try
            {
                string access = SysPara.GetSysPara("SysConn").ToString();
                string SelectItemDefColumn = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 1) AND fchrClass='VIP客户'";
                DataSet myDataSet = SqlAccess.ExecuteDataset(access, CommandType.Text, SelectItemDefColumn);
                if (myDataSet.Tables.Count > 0)
                {
                    myItemDefColumn = myDataSet.Tables[0];
                }
            }
            catch
            {
                myItemDefColumn = new System.Data.DataTable();
            }
            return myItemDefColumn;
        }

        /// <summary>
        /// 未启用VIP自定义项
        /// </summary>
        /// <returns>列集合</returns>
        private DataTable GetNotVipFreeUsedColumn()
        {
            // VIP columns with fbitUsed = 0, the counterpart of GetVipFreeUsedColumn.
            DataTable myItemDefColumn = new System.Data.DataTable();
            try
            {
                string access = SysPara.GetSysPara("SysConn").ToString();
                string SelectItemDefColumn = "SELECT fchrDicDbName , fchrItem FROM RMUserDefBase WITH(NOLOCK) WHERE (fbitUsed = 0) AND fchrClass='VIP客户'";
                DataSet myDataSet = SqlAccess.ExecuteDataset(access, CommandType.Text, SelectItemDefColumn);
                if (myDataSet.Tables.Count > 0)
                {
                    myItemDefColumn = myDataSet.Tables[0];
                }
            }
            catch
            {
                myItemDefColumn = new System.Data.DataTable();
            }
            return myItemDefColumn;
        }

        #region 绑定数据源

        /// <summary>
        /// 初始化实体
        /// </summary>
        private void IniEntity()
        {
            //开单实体区
            this.objItemData.XmlItemNode = (System.Xml.XmlElement)xmlDoc.SelectSingleNode("Root/开单实体区");
            // objItemData receives the 开单实体区 element from xmlDoc, plus the reference control and
            // the grid it works with.
            this.objItemData.RefControl = this.refItem;
            this.objItemData.ItemGridView = this.myGridView;

            #region 设置消息提示框方法
            // Message-box texts come from their own file, 单据_零售单消息提示.xml, not from the working
            // template. Resources are applied in memory each time and never saved.
            string bizObjectID = "单据_零售单消息提示";
            try
            {
                System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                doc = new XmlDocument();
                string tempDefinateFile = string.Format("{0}\\xml\\Receipt\\{1}.xml",
            Tools.GetStringSysPara("DataPath"), bizObjectID);
                doc.Load(tempDefinateFile);
                Tools.ApplyXmlResource(doc,
                  Tools.GetResFile(tempDefinateFile, new System.Globalization.CultureInfo(SysPara.GetString("UICultureName"))));
                this.objItemData.XmlRetailMessageBox = doc.DocumentElement;
            }
            catch (System.Xml.XmlException e)
            {
                // Only XmlException is caught. The early return also skips creating objIDiscount
                // below. A missing file raises a different exception that is not caught here.
                RetailMessageBox.ShowError(this, string.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0049, bizObjectID) + e.Message);
                return;
            }
            #endregion

            // The discount creator is loaded at run time by assembly and type name. The object
            // then goes through the IDiscountCreate interface to produce objIDiscount.
            DiscountCreate discountCreate = System.Activator.CreateInstance("UFIDA.Retail.Discount", "UFIDA.Retail.Discount.DiscountCreate").Unwrap() as DiscountCreate;
            objIDiscount = ((IDiscountCreate)discountCreate).CreateDiscount();
        }
        #endregion
        /// <summary>
        /// Exposes the shared xmlDoc. Setting it replaces the document that every other method here
        /// reads and saves.
        /// </summary>
        public System.Xml.XmlDocument XMLDocm
        {
            get { return this.xmlDoc; }
            set { this.xmlDoc = value; }
        }

        /// <summary>
        /// Builds one text column per SingleItem child in template order, with header from Caption
        /// and data binding and name from MappingName. Existing columns are cleared first, so the
        /// method can run again after the template changes.
        /// </summary>
        public void InitGridView()
        {
            int columnsWidth = 0;
            //可见列数
            int visibleColumnNum = 0;

            XmlNode singleItem = xmlDoc.SelectSingleNode("Root/开单实体区/SingleItem");

            this.myGridView.Columns.Clear();

            foreach (XmlNode pNode in singleItem.ChildNodes)
            {
                DataGridViewColumn myColumn = new DataGridViewTextBoxColumn();
                myColumn.HeaderText = Tools.GetStringAttribute(pNode as XmlElement, "Caption");
                myColumn.DataPropertyName = Tools.GetStringAttribute(pNode as XmlElement, "MappingName");
                myColumn.Name = myColumn.DataPropertyName;
                myColumn.Visible = GetColumnIsVisible(pNode);
                myColumn.Tag = Tools.GetBoolAttribute(pNode as XmlElement, "SupportMultiLanguage");
                // Width and cell style are read only for visible columns. Only those columns count
                // toward the width sum used below.
                if (myColumn.Visible)
                {
                    myColumn.Width = Tools.GetIntAttribute(pNode as XmlElement, "Width");
                    visibleColumnNum += 1;
                    columnsWidth += myColumn.Width;
                    myColumn.DefaultCellStyle = GetDefaultCellStyle(pNode);
                }
                myColumn.SortMode = DataGridViewColumnSortMode.NotSortable;

                this.myGridView.Columns.Add(myColumn);
                myColumn.Visible = GetColumnIsVisible(pNode);
                
            }
            // Leftover space equals grid width minus row header width minus the visible column
            // widths minus 5. RowHeadersWidth is set to 33 further down, so this uses whatever
            // value the grid had before.
            columnsWidth = this.myGridView.Width - this.myGridView.RowHeadersWidth - columnsWidth-5;


            
            if (columnsWidth > 0 && visibleColumnNum>0)
            {
                // Leftover space is split evenly by integer division, and the remainder goes to
                // the last visible column, which is then set to Fill. Example: grid 800, row
                // header 33, visible widths 200+150+100 give 800-33-450-5=312. Each column gains
                // 104. With 313, the last column also gets the remaining 1. When the columns
                // already fill the grid, nothing is redistributed.
                int splitWidth = columnsWidth / visibleColumnNum;
                DataGridViewColumn lastVisibleColumn = null;
                foreach (DataGridViewColumn dgvc in this.myGridView.Columns)
                {
                    if (dgvc.Visible)
                    {
                        dgvc.Width += splitWidth;
                        columnsWidth -= splitWidth;
                        lastVisibleColumn = dgvc;
                    }
                }
                lastVisibleColumn.Width += columnsWidth;
                lastVisibleColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            }
            #region  网格颜色设置

            try
            {
                // Each color attribute is read and passed to GetColorFromString. Exceptions are
                // swallowed, so a missing node or bad value does not stop the grid setup.
                XmlElement ColorNode = xmlDoc.SelectSingleNode("Root/网格颜色控制") as XmlElement;
                if (ColorNode != null)
                {
                    string str0 = Tools.GetStringAttribute(ColorNode, "SelectionBackColor");
                    GetColorFromString(str0);
                    string str1 = Tools.GetStringAttribute(ColorNode, "AlternatingRowBackColor");
                    GetColorFromString(str1);
                    string str2 = Tools.GetStringAttribute(ColorNode, "DefaultRowBackColor");
                    GetColorFromString(str2);
                    string str3 = Tools.GetStringAttribute(ColorNode, "SelectionForeColor");
                    GetColorFromString(str3);
                    string str4 = Tools.GetStringAttribute(ColorNode, "AlternatingRowForeColor");
                    GetColorFromString(str4);
                    string str5 = Tools.GetStringAttribute(ColorNode, "DefaultRowForeColor");
                    GetColorFromString(str5);
                    string str6 = Tools.GetStringAttribute(ColorNode, "CaptionBackColor");
                    GetColorFromString(str6);
                    string str7 = Tools.GetStringAttribute(ColorNode, "CaptionForeColor");
                    GetColorFromString(str7);
                }
            }
            catch
            {

            }

            #region GridView样式更改
            // Header and cell fonts and colors are fixed here and do not depend on the template.
            DataGridViewCellStyle columnHeaderCellStyle = new DataGridViewCellStyle();
            columnHeaderCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            columnHeaderCellStyle.Font = new System.Drawing.Font("微软雅黑", (float)12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
            columnHeaderCellStyle.ForeColor = Color.Black;
            columnHeaderCellStyle.BackColor = Color.White;
            this.myGridView.ColumnHeadersDefaultCellStyle.ApplyStyle(columnHeaderCellStyle);

            DataGridViewCellStyle cellStyle = new DataGridViewCellStyle();
            cellStyle.Font = new System.Drawing.Font("微软雅黑", (float)10.5, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            cellStyle.ForeColor = Color.Black;
            cellStyle.BackColor = Color.White;
            this.myGridView.DefaultCellStyle.ApplyStyle(cellStyle);
            //设置行高
            this.myGridView.RowTemplate.Height = 39;
            //设置列标题高度
            this.myGridView.ColumnHeadersHeight = 39;

            // Row header width is fixed at 33, and users cannot resize it.
            this.myGridView.RowHeadersWidth = 33;
            this.myGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            //设置Grid网格线色
            this.myGridView.CellBorderStyle = DataGridViewCellBorderStyle.Single;
            this.myGridView.GridColor = Color.FromArgb(226, 226, 226);

            this.myGridView.BorderStyle = BorderStyle.None;

            this.myGridView.ColumnHeaderBorderBottomColor = Color.Black;

            this.myGridView.AdvancedColumnHeadersBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedColumnHeadersBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedColumnHeadersBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None;

            this.myGridView.AdvancedRowHeadersBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedRowHeadersBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedRowHeadersBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None;

            this.myGridView.AdvancedCellBorderStyle.Top = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedCellBorderStyle.Left = DataGridViewAdvancedCellBorderStyle.None;
            this.myGridView.AdvancedCellBorderStyle.Right = DataGridViewAdvancedCellBorderStyle.None;

            this.myGridView.RowHeaderFont = new System.Drawing.Font("微软雅黑", (float)10.5, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            this.myGridView.RowHeaderForeColor = Color.Black;

            // Clicking selects whole rows, and cell text wraps onto more lines within the 39-pixel
            // row height.
            this.myGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.myGridView.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True;

            #endregion

            #endregion
            //设置演示销售方向按钮
            setGridViewDirectionBtnShow();
        }

        /// <summary>
        /// Plain wrapper around the iMargin field.
        /// </summary>
        public int ButtonMargin
        {
            get
            {
                return iMargin;
            }
            set
            {
                iMargin = value;
            }
        }

        /// <summary>
        /// Each call adds another 100×1 PictureBox with a fixed color to leftUp. No position is
        /// set, so the line sits at the control's default location.
        /// </summary>
        public void paintButtonLine()
        {
            PictureBox line_end = new PictureBox();

            line_end.BackColor = Color.FromArgb(172, 187, 210);
            line_end.Size = new Size(100, 1);
            leftUp.Controls.Add(line_end);
        }
    }
}
