/*
 * Handles the logo, font, item-picker and display options of the receipt configuration form,
 * working against the shared xmlDoc settings document and the picLog picture box. A chosen image
 * is scaled by MakeLogoPic to the picture box height and shown, and its source path is kept in
 * picLog.Tag. SaveLog later reads that Tag and either copies the file to CorpLogo.jpg in the
 * images folder or, when the Tag is empty or names no existing file, deletes that stored file.
 * IniLog uses the IsDefaultLogo attribute of Root/CorpLogo to choose between the built-in culture
 * logo and the stored file. The Set* methods copy control values into attributes under Root,
 * creating attributes that are missing, and the Init* methods read those nodes back into controls.
 */
using System;
using System.Drawing;
using System.Data;
using System.Globalization;
using System.Windows.Forms;
using System.Xml;

using UFIDA.Retail.Business.Data;
using UFIDA.Retail.Business.Session;
using UFIDA.Retail.Common;
using UFIDA.Retail.DataAccess;
using UFIDA.Retail.Utility;

using System.IO;
    

namespace UFIDA.Retail.RetailReceipt
{
    /// <summary>
    /// Summary description for FormConfig.
    /// </summary>
    public partial class FormConfig: System.Windows.Forms.Form
    {
        #region ////MF///
        /// <summary>
        /// Loads the image at originalImagePath and works out a target size and a source rectangle
        /// from mode. It draws that rectangle into a new bitmap of the target size and saves the
        /// result as JPEG at thumbnailPath. Exceptions reach the caller, and the images and
        /// graphics are disposed after the save attempt.
        /// </summary>
        private void MakeSmallPic(string originalImagePath, string thumbnailPath, int width, int height, string mode)
        {
            try 
            {
              
                System.Drawing.Image originalImage = System.Drawing.Image.FromFile(originalImagePath);
              

                // The target size starts as the requested width and height. "HW" and any
                // unrecognised mode keep both values, so the whole picture is stretched to exactly
                // width x height.
                int tow = width;
                int toh = height;

                // x, y, ow and oh describe the source rectangle. It stays the full image unless
                // mode is "Cut".
                int x = 0;
                int y = 0;
                int ow = originalImage.Width;
                int oh = originalImage.Height;


                // Mode strings are matched case-sensitively, so "cut" or "w" fall to the default
                // branch and behave like "HW".
                switch (mode)
                {
                    case "HW"://指定高宽缩放（可能变形）                
                        break;
                    case "W"://指定宽，高按比例                    
                        // Height follows the aspect ratio using integer division. Example: an
                        // 800x600 original with width 200 gives toh = 600*200/800 = 150.
                        toh = originalImage.Height * width / originalImage.Width;
                        break;
                    case "H"://指定高，宽按比例
                        // Width follows the aspect ratio. Example: an 800x600 original with height
                        // 150 gives tow = 800*150/600 = 200.
                        tow = originalImage.Width * height / originalImage.Height;
                        break;
                    case "Cut"://指定高宽裁减（不变形）                
                        // Compares aspect ratios as doubles. When the source is relatively wider
                        // than the target, the full height is kept and a centred vertical strip is
                        // cut. Example: 800x600 into 100x100 gives 1.33 > 1, so oh = 600, ow =
                        // 600*100/100 = 600 and x = (800-600)/2 = 100.
                        if ((double)originalImage.Width / (double)originalImage.Height > (double)tow / (double)toh)
                        {
                            oh = originalImage.Height;
                            ow = originalImage.Height * tow / toh;
                            y = 0;
                            x = (originalImage.Width - ow) / 2;
                        }
                        else
                        {
                            // Otherwise the source is relatively taller, so the full width is kept
                            // and y centres the crop vertically.
                            ow = originalImage.Width;
                            oh = originalImage.Width * height / tow;
                            x = 0;
                            y = (originalImage.Height - oh) / 2;
                        }                        
                        break;
                    default:
                        break;
                }

                 
                
                //新建一个bmp图片
                System.Drawing.Image bitmap =new System.Drawing.Bitmap(tow, toh);
                //新建一个画板
                System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap);

                //设置高质量插值法
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;

                //设置高质量,低速度呈现平滑程度
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

                //清空画布并以透明背景色填充
                g.Clear(System.Drawing.Color.Transparent);

                //在指定位置并且按指定大小绘制原图片的指定部分
                g.DrawImage(originalImage, new System.Drawing.Rectangle(0, 0,tow, toh),
                    new System.Drawing.Rectangle(x, y, ow, oh),
                    System.Drawing.GraphicsUnit.Pixel);

                try
                {
                    // The output is always encoded as JPEG, whatever extension thumbnailPath
                    // carries.
                    bitmap.Save(thumbnailPath, System.Drawing.Imaging.ImageFormat.Jpeg);
                }
                catch (System.Exception e)
                {
                    throw e;
                }
                finally
                {
                    // Image.FromFile keeps the source file locked until the image is disposed, so
                    // disposing here frees that file.
                    originalImage.Dispose();
                    bitmap.Dispose();
                    g.Dispose();
                }

            }
            catch 
            {
                
                throw;
            }

        }
        #endregion
        #region //////MF////
        /// <summary>
        /// Lets the user pick an image file and shows it scaled to the logo box. The source path is
        /// stored in picLog.Tag, which SaveLog later uses to copy the file into place. A load
        /// failure or an over-wide result shows a message and leaves the current logo untouched.
        /// </summary>
        private void btReplacing_Click(object sender, System.EventArgs e)
        {
            OpenFileDialog openfile = new OpenFileDialog();
            // The filter is built from description|pattern pairs split over three strings, so each
            // continuation starts with the separator that joins it to the previous pair. The last
            // entry groups every listed extension.
            string filter = "JPEG(*.JPG;*.JPEG;*.JPE;*.JFIF)|*.JPG;*.JPEG;*.JPE;*.JFIF|GIF(*.GIF)";
            filter += "|*.GIF|位图文件(*.bmp)|*.bmp|TIFF(*.TIFF;*.TIF)|*.TIFF;*.TIF|PNG(*.PNG)|*.PNG";
            filter += "|所有图片|*.JPG;*.JPEG;*.JPE;*.JFIF;*.GIF;*.bmp;*.TIFF;*.TIF;*.PNG";
            openfile.Filter = filter;           
            openfile.FileName = "";
            if (openfile.ShowDialog() == DialogResult.OK)
            {
                string path =openfile.FileName ;      
                // These receive the image dimensions as strings, only for the size warning
                // message.
                string  outHeight="0"; 
                string outWidth="0";  
                Image image =MakeLogoPic(path,out outWidth,out outHeight);
                // MakeLogoPic returns null both when the file is missing and when loading or
                // scaling throws.
                if (image == null)
                {
                    RetailMessageBox.ShowExclamation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0015);
                    return;
                }
                // The width tested is the scaled width, not the original one. Example: with a
                // 60-pixel-high logo box, a 20000x100 image scales to 20000*60/100 = 12000 and is
                // rejected.
                if (image.Width>10000)
                {
                    string info = String.Format(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0016, outHeight, outWidth);
                    RetailMessageBox.ShowExclamation(info);
                   return;
                }  
                // The Tag must hold the source path, because SaveLog copies from it and treats an
                // empty Tag as a request to revert to the default logo.
                picLog.Tag = path;
                picLog.Image = image;             
            }        
        }

        /// <summary>
        /// Returns a new bitmap whose height equals picLog.Height and whose width keeps the aspect
        /// ratio. The out parameters are filled with the original dimensions as strings. It returns
        /// null when the file does not exist or any step throws.
        /// </summary>
        private Image MakeLogoPic(string path ,out string outHeight,out string outWidth) 
        {
            Image image = null;
            // The out values are set to "0" first so they hold a defined value on the early return
            // and on failure.
            outHeight = "0";
            outWidth = "0";
            System.Drawing.Image loadFromeFile;
            System.Drawing.Image cloneImage;
            try
            {
                //路径不存在 直接返回null
                if (!System.IO.File.Exists(path))
                {
                    return image;
                }
                // Clears attributes such as read-only, because the FileStream below opens with
                // FileMode.Open and default read/write access, which fails on a read-only file.
                System.IO.File.SetAttributes(path, System.IO.FileAttributes.Normal);
                // The scale target is read from the logo box's current height, so the result
                // depends on the control's layout at call time.
                int logHeight = picLog.Height;          
                System.IO.FileStream fileStream = new System.IO.FileStream(path, System.IO.FileMode.Open);
                loadFromeFile = System.Drawing.Image.FromStream(fileStream);
                // The rest of the method works from the clone, so the loaded image can be disposed
                // and the stream closed without keeping the source file open.
                cloneImage = loadFromeFile.Clone() as System.Drawing.Image;
                fileStream.Close();


                outHeight = cloneImage.Height.ToString();
                outWidth = cloneImage.Width.ToString();

                loadFromeFile.Dispose();
                loadFromeFile = null;
                int tow = logHeight;
                int toh = 0;
                int x = 0;
                int y = 0;
                int ow = cloneImage.Width;
                int oh = cloneImage.Height;
                toh = logHeight;
                // Example: a 60-pixel-high box and a 400x200 image give tow = 400*60/200 = 120, so
                // the bitmap is 120x60. A zero-height image throws here and yields null.
                tow = cloneImage.Width * logHeight / cloneImage.Height;
                Image bitmap = new System.Drawing.Bitmap(tow, toh);
                System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High;
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                g.Clear(System.Drawing.Color.Transparent);
                // Draws the whole source into the whole target rectangle with high-quality
                // interpolation, so the image is resized without cropping.
                g.DrawImage(cloneImage, new System.Drawing.Rectangle(0, 0, tow, toh),
               new System.Drawing.Rectangle(x, y, ow, oh), System.Drawing.GraphicsUnit.Pixel);
                image = bitmap;
            }
            catch            
            {
                // Every failure is reduced to null. The caller then shows a message
                // (btReplacing_Click) or leaves the picture box empty (IniLog).
                image = null;
            }
            return image;
        }
        #endregion
        #region ///logo还原///
        /// <summary>
        /// logo还原
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btResume_Click(object sender, System.EventArgs e)
        {             
            // Builds the images folder from the DataPath parameter by uppercasing it and replacing
            // each "DATA" with "Images". Example: "C:\Retail\Data" becomes "C:\RETAIL\Images".
            string imagePath = UFIDA.Retail.Common.Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA", "Images");
            imagePath = string.Format(@"{0}\{1}.jpg",imagePath,"CorpLogo");
            // The stored custom logo is removed. Its attributes are reset first because
            // File.Delete fails on a read-only file.
            if (System.IO.File.Exists(imagePath))
            {
                System.IO.File.SetAttributes(imagePath, System.IO.FileAttributes.Normal);
                System.IO.File.Delete(imagePath);
            }
            // Setting IsDefaultLogo to "True" makes IniLog load the built-in culture logo. The
            // attribute must already exist on the node.
            XmlNode corpLogNode = this.xmlDoc.SelectSingleNode("Root/CorpLogo");
            if (corpLogNode != null)
            {
                corpLogNode.Attributes["IsDefaultLogo"].Value = "True";
                this.xmlDoc.Save(imagePath);
            }
            // Reloads the preview from the updated settings so the form shows the default logo
            // straight away.
            IniLog();

        }
        #endregion
        #region ///加载logo//
        /// <summary>
        /// 加载logo
        /// </summary>
        private void IniLog()
        { 
            // The Tag is reset to empty first. Unless a stored custom file is loaded below,
            // SaveLog then sees no source path and treats the logo as the default.
            picLog.BackgroundImage = global::UFIDA.Retail.RetailReceipt.Properties.Resources.top_bg03 ;
            picLog.Tag = "";
            //处理店名
            try
            {
                // panel1_Paint draws the store name on top of this header background.
                this.panel1.BackgroundImage = RetailTools.GetImage("head_bg.png");
                this.panel1.Paint += new PaintEventHandler(panel1_Paint);

                // A missing Root/CorpLogo node leaves picLog with no image set here, only the
                // background.
                System.Xml.XmlNode sysLogNode = this.xmlDoc.SelectSingleNode("Root/CorpLogo");
                if (sysLogNode!=null)
                {
                    // Compared case-sensitively with "True". Any other value, including "true",
                    // takes the custom-logo branch.
                    string isDefault=sysLogNode.Attributes["IsDefaultLogo"].Value;
                    //是默认的
                    if (isDefault.Equals("True"))
                    {
                        //之前没有改动过 依然是系统默认的
                        string defaultName = currentCulture.Name.ToUpper() == "ZH-CN" ? "Comlogo_Ch.png" : "Comlogo_En.png";
                        // Only the zh-CN culture gets the Chinese logo; every other culture gets
                        // the English one.
                        picLog.Image = RetailTools.GetImage(defaultName);
                        picLog.Tag = "";
                    }
                    else 
                    {                                              
                        // In the custom branch, a missing CorpLogo.jpg leaves picLog.Image as it
                        // was and the Tag empty.
                        Image image = null;
                        //非默认的 判断Image文件夹下是否有这个文件 如果有就加载
                        string path = UFIDA.Retail.Common.Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA", "Images");
                        //正在使用的图片
                        path = string.Format(@"{0}\{1}.jpg", path, "CorpLogo");
                        string outHeight = "0";
                        string outWidth = "0";
                        if (System.IO.File.Exists(path))
                        {
                            // The Tag is set to the stored file itself, so a later SaveLog finds
                            // the source equal to the target and skips the copy.
                            image = MakeLogoPic(path, out outWidth,out outHeight);                        
                            picLog.Image = image;
                            picLog.Tag = path;
                        }
                    }
                }
            }
            catch 
            {
                    // Any exception, such as a missing IsDefaultLogo attribute, falls back to a
                    // built-in resource image with an empty Tag.
                    picLog.Image = (Image)global::UFIDA.Retail.RetailReceipt.Properties.Resources.UFIDA;
                    picLog.Tag = "";
            }          
        }
        /// <summary>
        /// 绘制店名
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void panel1_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            // Reads the StoreName system parameter on every paint, so a changed value appears at
            // the next repaint. The text is drawn at a fixed point (129,20) in an 18pt bold font
            // with an RGB(25,99,162) brush.
            Graphics g = e.Graphics;
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
            g.DrawString(UFIDA.Retail.Common.Tools.GetStringSysPara("StoreName"), 
                new Font("黑体", 18, FontStyle.Bold), new SolidBrush(Color.FromArgb(25, 99, 162)), new PointF(129, 20));
        }
        #endregion
        /// <summary>
        /// 保存定制界面
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        private bool SaveLog(string path)
        {
            // Returns true when the logo was reverted to the default, that is, when the Tag holds
            // no existing file. It returns false when a custom logo was copied or kept, and also
            // when any exception occurs, because exceptions are swallowed. An empty path argument
            // means CorpLogo.jpg in the images folder.
            bool isResume = false;
            try
            {
                if (path.Equals(""))
                {
                    path = UFIDA.Retail.Common.Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA", "Images");
                    path = string.Format(@"{0}\{1}.jpg",path,"CorpLogo");
                   
                }
                // The Tag is the source path set by btReplacing_Click or IniLog. A null Tag throws
                // here and ends in the catch, so the method returns false.
                string tempPath = picLog.Tag.ToString();
                //图片为控件默认logo或者图片为空
                if (tempPath.Equals("") || !System.IO.File.Exists(tempPath))
                {                 
                    // With no custom source, the stored logo file is deleted, after its attributes
                    // are reset so a read-only flag cannot block the delete.
                    if (System.IO.File.Exists(path))
                    {
                        System.IO.File.SetAttributes(path, System.IO.FileAttributes.Normal);
                        //做了还原操作
                        System.IO.File.Delete(path);                        
                    }
                    isResume = true;
                }
                else if (!tempPath.Equals(path))
                {
                    //临时文件和插件logo文件不相等的时候才进行覆盖操作
                    System.IO.File.Copy(tempPath,path, true);
                    // The copy overwrites an existing target. Resetting attributes afterwards
                    // keeps a read-only flag on the copy from blocking a later overwrite or
                    // delete.
                    System.IO.File.SetAttributes(path, System.IO.FileAttributes.Normal);
                }
                
            }
            catch
            {
            }
            return isResume;
        }
        /// <summary>
        /// 删除明细行保存，
        /// </summary>
        private void SaveItemLines()
        {
        }

        /// <summary>
        /// A shared ValueChanged handler for NumericUpDown controls. Each control's Tag names the
        /// attribute to update on the XmlNode held in the selected tree node's Tag.
        /// </summary>
        private void txtLines_ValueChanged(object sender, System.EventArgs e)
        {
            // 明细行数修改时，赋值到相应节点
            NumericUpDown nudLines = sender as NumericUpDown;
            if (nudLines == null)
                return;

            int lineValue;
            // The decimal value is converted through its string form, so a value with a fractional
            // part such as 2.5 fails to parse and nothing is written.
            if (Int32.TryParse(nudLines.Value.ToString(), out lineValue))
            {
                if (nudLines.Tag.ToString() == "Lines")
                {
                    // Only the control tagged "Lines" is range-checked (2 to 8 inclusive). An
                    // out-of-range value shows a message and leaves the XML node unchanged while
                    // the control keeps the value.
                    if (lineValue < 2 || lineValue > 8)
                    {
                        RetailMessageBox.ShowInformation(UFIDA_Retail_RetailReceipt.RES_STR_INFO_0004);
                        return;
                    }
                }

                // 取得当前选中节点
                TreeNode tnNode = treeItems.SelectedNode;
                // With no selected node, or a node whose Tag is not an XmlNode, the change is not
                // stored anywhere.
                if (tnNode == null)
                    return;
                System.Xml.XmlNode node = tnNode.Tag as XmlNode;
                if (node == null)
                    return;

                // The attribute named by the Tag must already exist on the node; it is not created
                // here.
                node.Attributes[nudLines.Tag.ToString()].Value = lineValue.ToString();
            }

        }

        /// <summary>
        /// Returns fileName unchanged when currentCulture is null, has an empty (invariant) name or
        /// is zh-CN. Otherwise it appends an underscore and the culture name, e.g. "Receipt" with
        /// en-US becomes "Receipt_en-US".
        /// </summary>
        private string GetTemplateFile(string fileName)
        {
            if (currentCulture == null)
            {
                return fileName;
            }

            if (string.IsNullOrEmpty(currentCulture.Name) || currentCulture.Name.ToUpper() == "ZH-CN")
            {
                return fileName;
            }
            else
            {
                return fileName + "_" + currentCulture.Name;
            }
        }
        /// <summary>
        /// Same naming rule as the overload above, but applied to an explicitly supplied culture
        /// instead of the form's currentCulture.
        /// </summary>
        private string GetTemplateFile(string fileName, CultureInfo cultureInfo)
        {
            if (cultureInfo == null)
            {
                return fileName;
            }

            if (string.IsNullOrEmpty(cultureInfo.Name) || cultureInfo.Name.ToUpper() == "ZH-CN")
            {
                return fileName;
            }
            else
            {
                return fileName + "_" + cultureInfo.Name;
            }
        }
        #region //////设置字体//////
        /// <summary>
        /// 设置字体
        /// </summary>
        /// <param name="nodeName">节点名</param>
        /// <param name="font">字体</param>
        private void SetFont(string nodeName, Font font)
        {
            // Opens a font dialog preset to the given font. On OK it writes the chosen size,
            // family name and style into the named node under the font-control section of Root.
            // Cancelling changes nothing.
            FontDialog fontDialog = new FontDialog();
            fontDialog.Font = font;
            if (System.Windows.Forms.DialogResult.OK ==  fontDialog.ShowDialog())
            {
                this.fontManager.FontStyles.FontGridCaption = fontDialog.Font;
                System.Xml.XmlNode fontNode = xmlDoc.SelectSingleNode("Root/字体控制/" + nodeName);
                if (fontNode != null)
                {
                    // The three attributes must already exist on the node. Size is formatted with
                    // the current culture, and Style is written as flag names such as "Bold,
                    // Italic".
                    fontNode.Attributes["FontSize"].Value = fontDialog.Font.Size.ToString();
                    fontNode.Attributes["FontFamily"].Value = fontDialog.Font.FontFamily.Name.ToString();
                    fontNode.Attributes["FontStyle"].Value = fontDialog.Font.Style.ToString();
                    
                }
            }
        }

        /// <summary>
        /// Each font button passes its own node name and current font to SetFont. Nothing happens
        /// while fontManager has no FontStyles loaded.
        /// </summary>
        private void btnCaptionFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("网格标题行字体", this.fontManager.FontStyles.FontGridCaption);
            }
        }

        private void btnAlternatingRowFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("网格奇数行字体", this.fontManager.FontStyles.FontGridAlternatingRow);
            }
        }

        private void btnShortCutFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("快捷按钮字体", this.fontManager.FontStyles.FontShortCut);
            }
        }

        private void btnTotalFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("汇总字体", this.fontManager.FontStyles.FontTotal);
            }
        }

        private void btnStoreNameFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("店名字体", this.fontManager.FontStyles.FontStoreName);
            }
        }

        private void btnRowFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("网格偶数行字体", this.fontManager.FontStyles.FontGridRow);
            }
        }

        private void btnBillDateFont_Click(object sender, System.EventArgs e)
        {
            if (this.fontManager.FontStyles != null)
            {
                SetFont("单据日期字体", this.fontManager.FontStyles.FontBillDate);
            }
        }


        private void cmbDock_SelectedIndexChanged(object sender, System.EventArgs e)
        {
        }

        /// <summary>
        /// Copies the dock combo box choice into the Direction attribute of Root/ItemPicker,
        /// creating the attribute when it is missing so the assignment below cannot hit a null
        /// attribute.
        /// </summary>
        private void SetItemDock()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/ItemPicker");

            // Without the touch panel the picker settings are never loaded (no selection, -1), and
            // the template keeps its direction.
            if (node != null && cmbDock.SelectedIndex != -1)
            {
                if (node.Attributes["Direction"] == null)
                {
                    node.Attributes.Append(xmlDoc.CreateAttribute("Direction"));
                }
                // Index 0 is stored as "Buttom" and 1 as "Right"; the reader of this attribute must
                // expect this spelling.
                node.Attributes["Direction"].Value = (cmbDock.SelectedIndex == 0) ? "Buttom" : "Right";
            }
        }

        /// <summary>
        /// Writes the selected percentage text into the Percentage attribute of Root/ItemPicker. It
        /// creates the attribute if needed and falls back to "30" when nothing is selected.
        /// </summary>
        private void SetItemPercentage()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/ItemPicker");

            if (node != null)
            {
                if (node.Attributes["Percentage"] == null)
                {
                    node.Attributes.Append(xmlDoc.CreateAttribute("Percentage"));
                }

                if (cmbPercentage.SelectedItem == null)
                {
                    node.Attributes["Percentage"].Value = "30";
                }
                else
                {
                    node.Attributes["Percentage"].Value = cmbPercentage.SelectedItem.ToString();
                }             }
        }

        /// <summary>
        /// Stores the checkbox state in the IsShow attribute of Root/ItemInfoDisplay as "True" or
        /// "False", the form InitShowItemDetail reads back. Nothing is written when the node does
        /// not exist.
        /// </summary>
        private void SetItemDetail()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/ItemInfoDisplay");

            if (node != null)
            {
                if (node.Attributes["IsShow"] == null)
                {
                    node.Attributes.Append(xmlDoc.CreateAttribute("IsShow"));
                }
                node.Attributes["IsShow"].Value = (cbIsDisplayItemDetail.Checked == true).ToString();
            }
        }
        #endregion
        private void lblDock_Click(object sender, System.EventArgs e)
        {
        }
        /// <summary>
        /// Assigns localised resource text to the form's controls. Because the combo boxes' Items
        /// are appended with AddRange, a second call would add duplicate entries, so it has to run
        /// once per form instance.
        /// </summary>
        private void ApplyUIText()
        {
            this.btExport.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btExport_Text;
            this.btOK.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btOK_Text;
            this.btExit.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btExit_Text;
            this.btImport.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btImport_Text;
            this.btResumeDefault.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btResumeDefault_Text;
            this.tabPage4.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage4_Text;
            this.label6.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label6_Text;
            this.btVipEnd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btVipEnd_Text;
            this.btVipFirst.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btVipFirst_Text;
            this.ckNote.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_ckNote_Text;
            this.chkVIPList.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_chkVIPList_Text;
            this.label17.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label17_Text;
            this.label26.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label26_Text;
            this.label27.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label27_Text;
            this.btVIPDown.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btVIPDown_Text;
            this.btVIPUp.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btVIPUp_Text;
            this.label20.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label20_Text;
            this.tabPage3.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage3_Text;
            this.groupBox10.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_groupBox10_Text;
            this.label25.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label25_Text;
            this.label30.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label30_Text;
            this.label23.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label23_Text;
            this.label28.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label28_Text;
            this.label29.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label29_Text;
            this.label22.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label22_Text;
            this.label24.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label24_Text;
            this.label31.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label31_Text;
            this.groupBox11.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_groupBox11_Text;
            this.label15.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label15_Text;
            this.label11.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label11_Text;
            this.tabKey.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabKey_Text;
            this.btKeyEnd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btKeyEnd_Text;
            this.btKeyFirst.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btKeyFirst_Text;
            this.btDelete.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btDelete_Text;
            this.btAdd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btAdd_Text;
            this.btKeyDown.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btKeyDown_Text;
            this.btKeyUp.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btKeyUp_Text;
            this.lbKeyCommand.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_lbKeyCommand_Text;
            this.label18.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label18_Text;
            this.label16.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label16_Text;
            this.label13.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label13_Text;
            this.label9.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label9_Text;
            this.label8.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label8_Text;
            this.label7.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label7_Text;
            this.label12.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label12_Text;
            this.label14.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label14_Text;
            this.tabPage1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage1_Text;
            this.btGridEnd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btGridEnd_Text;
            this.btGridFirst.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btGridFirst_Text;
            this.btDown.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btDown_Text;
            this.btUp.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btUp_Text;
            this.label5.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label5_Text;
            this.label4.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label4_Text;
            this.label3.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label3_Text;
            this.label2.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label2_Text;
            this.label1.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label1_Text;
            this.tabPage2.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage2_Text;
            this.btResume.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btResume_Text;
            this.btReplacing.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btReplacing_Text;
            this.tabPageItem.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPageItem_Text;
            this.lblDock.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_lblDock_Text;
            this.label10.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label10_Text;
            this.groupBox9.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_groupBox9_Text;
            this.groupBox8.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_groupBox8_Text;
            this.btnSetFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnSetFont_Text;
            this.label19.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label19_Text;
            this.lblLines.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_lblLines_Text;
            this.label21.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label21_Text;
            this.lbl2.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_lbl2_Text;
            this.tabPage5.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage5_Text;
            this.btnBillDateFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnBillDateFont_Text;
            this.btnStoreNameFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnStoreNameFont_Text;
            this.btnTotalFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnTotalFont_Text;
            this.btnShortCutFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnShortCutFont_Text;
            this.btnAlternatingRowFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnAlternatingRowFont_Text;
            this.btnRowFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnRowFont_Text;
            this.btnCaptionFont.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnCaptionFont_Text;
            ((Control)this.btnItem1).Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnItem1_Text;
            ((Control)this.btnItem2).Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnItem2_Text;
            this.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_Text;
            this.label32.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label32_Text;
            this.label33.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_label33_Text;
            // cbAlign and cbProAlign receive the same three entries in the same order, so a given
            // index means the same alignment in both.
            this.cbAlign.Items.AddRange(new string[] { 
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0342,
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0343,
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0344});
            this.cbProAlign.Items.AddRange(new string[] { 
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0342,
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0343,
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0344});
			// The order fixes the indices: entry 0 is what SetItemDock stores as "Buttom" and
			// entry 1 as "Right".
			this.cmbDock.Items.AddRange(new string[] { 
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0345,
                UFIDA_Retail_RetailReceipt.RES_STR_INFO_0346});
            this.tabPage6.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_tabPage6_Text;
            this.btnAdd.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnAdd_Text;
            this.btnDelete.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnDelete_Text;
            this.btnPre.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnPre_Text;
            this.btnNext.Text = UFIDA_Retail_RetailReceipt.RES_STR_CONTROL_FormConfig_btnNext_Text;
        }


        /// <summary>
        /// Clears palItems, then rebuilds buttons from the comma-separated item IDs in the Value
        /// attribute of Root/CommonlyUsedItems. The IDs are looked up in the Item table and
        /// AddItemButton receives both the query result and the raw Value string.
        /// </summary>
        private void InitCommonlyUsedItems()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/CommonlyUsedItems");
            palItems.Controls.Clear();
            // A missing node or an empty Value leaves the panel empty and runs no query.
            if (node != null && !string.IsNullOrEmpty(Tools.GetStringAttribute(node as XmlElement, "Value")))
            {
                string[] itemIds = Tools.GetStringAttribute(node as XmlElement, "Value").Split(',');
                for (int index = 0; index < itemIds.Length; index++)
                {
                    // Each ID is trimmed of spaces and surrounding single quotes, then any inner
                    // quote is doubled and the ID is wrapped in quotes. Example: "A01, 'B02'"
                    // becomes 'A01','B02' inside the IN list.
                    itemIds[index] = "'" + itemIds[index].Trim().Trim('\'').Replace("'", "''") + "'";
                }
                string strItemSql = string.Format("Select fchrItemID as 存货id, fchrItemName 存货名称 FROM Item WHERE fchrItemID IN ({0})", string.Join(",", itemIds));
                DataTable itemTable = SqlAccess.ExecuteDataTable(SysPara.ConnectionString, strItemSql);

                AddItemButton(itemTable, Tools.GetStringAttribute(node as XmlElement, "Value"));
            }
        }

        /// <summary>
        /// Makes sure Root/ItemInfoDisplay exists, creating it from the IsItemInfoDisplay system
        /// parameter when absent, then loads its IsShow value into the checkbox.
        /// </summary>
        private void InitShowItemDetail()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/ItemInfoDisplay");
            if (node == null)
            {
                // 不存在节点时，根据参数显示方式创建节点
                System.Xml.XmlNode itemDetailNode = xmlDoc.CreateNode(XmlNodeType.Element, "ItemInfoDisplay","");
                // A freshly created element has no attributes, so IsShow is always appended here.
                if (itemDetailNode.Attributes["IsShow"] == null)
                {
                    itemDetailNode.Attributes.Append(xmlDoc.CreateAttribute("IsShow"));
                }
                itemDetailNode.Attributes["IsShow"].Value = SysPara.GetString("IsItemInfoDisplay");

                System.Xml.XmlNode PrintNode = xmlDoc.SelectSingleNode("Root");
                if (PrintNode != null)
                    PrintNode.AppendChild(itemDetailNode);

                // Selects the node again so that node refers to the element now attached under
                // Root. If Root was missing, this stays null.
                node = xmlDoc.SelectSingleNode("Root/ItemInfoDisplay");
            }
            cbIsDisplayItemDetail.Checked = Tools.GetBoolAttribute(node as XmlElement, "IsShow");
        }

        /// <summary>
        /// Reads the Value attribute of Root/NoDisplayItemType, or an empty string when the node is
        /// absent, and hands it to BuildTree.
        /// </summary>
        private void InitDisplayItemType()
        {
            System.Xml.XmlNode node = xmlDoc.SelectSingleNode("Root/NoDisplayItemType");
            string noDisplayTypes = string.Empty;
            if (node != null)
            {
                noDisplayTypes = Tools.GetStringAttribute(node as XmlElement, "Value");
            }

            BuildTree(noDisplayTypes);
        }
    }
}
