/*
 * Shows a three-part picture header and places either built-in images or a scaled company logo in
 * its right-hand box. The constructor loads a template XML into xmlDoc, retrying with up to three
 * recovery levels. IniLogo must be called after construction: it reads the CorpLogo node from
 * xmlDoc, and when the default logo is not requested it asks MakeLogoPic for a bitmap scaled to
 * picStep5's height. Any failure while building the custom image falls back to the built-in
 * resources.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using UFIDA.Retail.Common;
namespace UFIDA.Retail.RetailReceipt.Controls
{
	public class UCLogo : System.Windows.Forms.UserControl
	{
		System.ComponentModel.IContainer components;
		public PictureBox picStep1;
		public PictureBox PicStep1
		{
			get{ return picStep1; }
		}
		public PictureBox picStep4;
		public PictureBox PicStep2
		{
			get
			{ 
				return null;
			}
		}
		PictureBox picStep5;
		public PictureBox PicStep
		{
			get { return this.picStep5; }
		}

		public delegate void RefreshTextDelegate(object sender,PaintEventArgs e);
		public RefreshTextDelegate RefreshTextHandler;
		/// <summary>
		/// Shared between the constructor, which fills it, and IniLogo, which reads it; if all
		/// three load attempts fail it stays empty, so IniLogo finds no CorpLogo node and goes
		/// straight to MakeLogoPic.
		/// </summary>
		XmlDocument xmlDoc=new XmlDocument();
		public UCLogo()
		{
			InitializeComponent();
			xmlDoc=new XmlDocument();
			string templateID="单据_零售单模板";
			// Level 0 loads or copies normally, and levels 1 and 2 rebuild the resolved copy from
			// scratch, so each retry runs only after the milder attempt has failed.
			bool ok=GetXmlDocument(templateID,0);
			if (!ok)
				ok=GetXmlDocument(templateID,1);
			//如再次不成功
			if (!ok)
				ok=GetXmlDocument(templateID,2);
		}
		/// <summary>
		/// Returns false on any exception instead of throwing, which lets the constructor move on
		/// to the next recovery level; templatePath is the resolved working copy and templateFile
		/// is the source it is copied from.
		/// </summary>
		private bool GetXmlDocument(string templateID,int errNum)
		{
			string realTemplateID = "单据_零售单模板";
			try
			{
				string templatePath=string.Format("{0}\\xml\\Receipt\\{1}.xml",Tools.GetStringSysPara("DataPath"),realTemplateID);
				templatePath=Tools.GetTemplateFileFullName( templatePath);
				string templateFile=string.Format("{0}\\xml\\Receipt\\{1}.xml",Tools.GetStringSysPara("DataPath"),templateID);
				// Level 1 deletes the working copy and recreates it from the temporary template if
				// that exists, otherwise from the base file, so the existence check below then
				// skips copying again.
				if (errNum==1) //第一次剔除错误
				{
					if (File.Exists(templatePath))
						File.Delete(templatePath);

                    templateFile = string.Format("{0}\\xml\\Receipt\\单据_零售单临时模板.xml", Tools.GetStringSysPara("DataPath"));
					templateFile=Tools.GetTemplateFileFullName(templateFile);
					
					if (File.Exists(templateFile))
					{
						File.Copy(templateFile,templatePath);
						File.SetAttributes(templatePath,FileAttributes.Normal);
						File.SetAttributes(templateFile,FileAttributes.Normal);
					}
					else 
					{
                        templateFile = string.Format("{0}\\xml\\Receipt\\{1}.xml", Tools.GetStringSysPara("DataPath"), templateID);
						File.Copy(templateFile,templatePath);
						File.SetAttributes(templatePath,FileAttributes.Normal);
						File.SetAttributes(templateFile,FileAttributes.Normal);
					}
				}
				if (errNum == 2)//第二次取临时文件
				{
					if (File.Exists(templatePath))
						File.Delete(templatePath);
					File.Copy(templateFile,templatePath);
					File.SetAttributes(templatePath,FileAttributes.Normal);
					File.SetAttributes(templateFile,FileAttributes.Normal);
				}
				// At level 0 an existing working copy is loaded as is, and only a missing one is
				// created from templateFile.
				if (!File.Exists(templatePath))
				{
					File.Copy(templateFile,templatePath);
					File.SetAttributes(templatePath,FileAttributes.Normal);
					File.SetAttributes(templateFile,FileAttributes.Normal);
				}
				xmlDoc.Load(templatePath);
				return true;
			}
			catch
			{
				return false;
			}

		}
		public void IniLogo()
		{
			// The IsDefaultLogo comparison is case-sensitive, so only the exact text "True"
			// selects the built-in images.
			XmlNode node=xmlDoc.SelectSingleNode("Root/CorpLogo");
			if (node !=null)
			{
				string IsDefaultLogo=node.Attributes["IsDefaultLogo"].Value;
				if (IsDefaultLogo.Equals("True"))
				{
                    picStep5.BackgroundImage = (Image)Properties.Resources.top_bg03;
                    picStep5.Image = (Image)Properties.Resources.UFIDA;
					// The box is resized to the resource image so the built-in logo shows at its
					// natural size.
					picStep5.Height=picStep5.Image.Height;
					picStep5.Width=picStep5.Image.Width;
					return;
				}
			}
			
			System.Drawing.Image img =MakeLogoPic();
			if ( img == null)
			{
                picStep5.BackgroundImage = (Image)Properties.Resources.top_bg03;
                picStep5.Image = (Image)Properties.Resources.UFIDA;
				picStep5.Height=picStep5.Image.Height;
				picStep5.Width=picStep5.Image.Width;
				return;
			}
			// Only the width is set because MakeLogoPic already produced an image exactly
			// picStep5.Height tall.
			picStep5.Width = img.Width;
			picStep5.Image = img;
		}
		private System.Drawing.Image MakeLogoPic()
		{
			System.Drawing.Image img = null;
			// The whole path is upper-cased before the replacement, so for example
			// "c:\retail\data" becomes "C:\RETAIL\Images" and the file looked for is
			// "C:\RETAIL\Images\CorpLogo.jpg"; every "DATA" occurrence is replaced.
			string strPath = Tools.GetStringSysPara("DataPath").ToUpper().Replace("DATA","Images");
			strPath = string.Format("{0}\\{1}.jpg",strPath,"CorpLogo");
			try
			{
				if (!File.Exists(strPath))
					return img;
				int targetHeight = this.picStep5.Height;
				FileStream fs = new FileStream(strPath, FileMode.Open);           
				System.Drawing.Image image = System.Drawing.Image.FromStream(fs);        
				// An Image made by FromStream needs its stream to stay open, so it is cloned
				// before fs is closed.
				System.Drawing.Image sourImg = image.Clone() as System.Drawing.Image;
				fs.Close();
				int destHeight = targetHeight;   
				int destX = 0;   
				int destY = 0;   
				int widSource = sourImg.Width;   
				int heiSource = sourImg.Height;   
				//长/高==新长/新高   
				int widDest = sourImg.Width * targetHeight/ sourImg.Height;       
				System.Drawing.Image bitmap = new System.Drawing.Bitmap(widDest, destHeight);   
				System.Drawing.Graphics g = System.Drawing.Graphics.FromImage(bitmap);   
				g.InterpolationMode=System.Drawing.Drawing2D.InterpolationMode.High;
				g.SmoothingMode=System.Drawing.Drawing2D.SmoothingMode.HighQuality;
				g.Clear(System.Drawing.Color.Transparent);
				g.DrawImage(sourImg, new System.Drawing.Rectangle(0, 0, widDest, destHeight), new System.Drawing.Rectangle(destX, destY, widSource, heiSource), System.Drawing.GraphicsUnit.Pixel);       
				img = bitmap;  
			}
			catch
			{
				// A zero source height, a zero target height or an unreadable file all end here,
				// and IniLogo then shows the built-in images.
				img=null;
			}
			return img; 
		}
		#region generate code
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

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(UCLogo));
			this.picStep5 = new System.Windows.Forms.PictureBox();
			this.picStep4 = new System.Windows.Forms.PictureBox();
			this.picStep1 = new System.Windows.Forms.PictureBox();
			((System.ComponentModel.ISupportInitialize)(this.picStep5)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.picStep4)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.picStep1)).BeginInit();
			this.SuspendLayout();
			// 
			// picStep5
			// 
			this.picStep5.BackColor = System.Drawing.Color.Transparent;
			this.picStep5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			this.picStep5.Dock = System.Windows.Forms.DockStyle.Right;
            this.picStep5.Image = (System.Drawing.Image)UFIDA.Retail.RetailReceipt.Properties.Resources.top_bg03;
			this.picStep5.Location = new System.Drawing.Point(567, 0);
			this.picStep5.Margin = new System.Windows.Forms.Padding(0);
			this.picStep5.Name = "picStep5";
			this.picStep5.Size = new System.Drawing.Size(161, 60);
			this.picStep5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
			this.picStep5.TabIndex = 12;
			this.picStep5.TabStop = false;
			// 
			// picStep4
			// 
			this.picStep4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.picStep4.Image = (System.Drawing.Image)UFIDA.Retail.RetailReceipt.Properties.Resources.top_bg01;
			this.picStep4.Location = new System.Drawing.Point(70, 0);
			this.picStep4.Name = "picStep4";
			this.picStep4.Size = new System.Drawing.Size(658, 60);
			this.picStep4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
			this.picStep4.TabIndex = 11;
			this.picStep4.TabStop = false;
			// 
			// picStep1
			// 
			this.picStep1.Cursor = System.Windows.Forms.Cursors.Hand;
			this.picStep1.Dock = System.Windows.Forms.DockStyle.Left;
			this.picStep1.Image = ((System.Drawing.Image)(resources.GetObject("picStep1.Image")));
			this.picStep1.Location = new System.Drawing.Point(0, 0);
			this.picStep1.Margin = new System.Windows.Forms.Padding(0);
			this.picStep1.Name = "picStep1";
			this.picStep1.Size = new System.Drawing.Size(70, 60);
			this.picStep1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
			this.picStep1.TabIndex = 1;
			this.picStep1.TabStop = false;
			this.picStep1.Tag = "Step11";
			// 
			// UCLogo
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.Lavender;
			this.Controls.Add(this.picStep4);
			this.Controls.Add(this.picStep5);
			this.Controls.Add(this.picStep1);
			this.Name = "UCLogo";
			this.Size = new System.Drawing.Size(728, 60);
			((System.ComponentModel.ISupportInitialize)(this.picStep5)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.picStep4)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.picStep1)).EndInit();
			this.ResumeLayout(false);

		}
		#endregion
		#endregion
	}
}
