using System.Windows.Forms;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 描述：构造树TreeView 控件使用，这是树的一项记录的子项
	/// </summary>
	public class TreeViewItem : TreeNode
	{
		private string iID;			//本节点的ID ， NULL 表示该节点是根节点
		private string iParentID;	//本节点的父节点ID
		private string sCaption;    //标题
		private string sImg;		//图片文件，根节点使用

		/// <summary>
		/// 构造一个记录的子项
		/// </summary>
		/// <param name="ID">本节点的ID</param>
		/// <param name="parentID">父节点的ID</param>
		/// <param name="caption">记录的标题</param>
		public TreeViewItem(string ID,string parentID,string caption)
		{	
			// The same ID is also stored in Tag, so code that only sees the base TreeNode can
			// still read it. The ID setter does not update Tag.
			iID=ID;
			iParentID=parentID;
			sCaption=caption;
			sImg=null;
			// Text is copied once here. Setting Caption later does not change the displayed text.
			Text=caption;			
			// -1 means the node uses the TreeView's default image instead of a specific one.
			ImageIndex=-1;
			SelectedImageIndex=-1;
			Tag = ID;
		}
		/// <summary>
		/// 构造一个记录的子项,这里可使用不同的图片
		/// </summary>
		/// <param name="ID">本节点的ID</param>
		/// <param name="parentID">父节点的ID</param>
		/// <param name="caption">记录的标题</param>
		/// <param name="selectedImageIndex">记录的选中的位图</param>
		/// <param name="imageIndex">记录的位图</param>
		public TreeViewItem(string ID,string parentID,string caption,int selectedImageIndex,int imageIndex)
		{	
			iID=ID;
			iParentID=parentID;
			sCaption=caption;
			sImg=null;
			Text=caption;			

			ImageIndex=imageIndex;
			SelectedImageIndex=selectedImageIndex;
			Tag = ID;
		}
		/// <summary>
		/// 构造一个记录的子项,这里用于构造树的根节点，可使用不同的图片
		/// </summary>
		/// <param name="ID">本节点的ID</param>
		/// <param name="parentID">父节点的ID</param>
		/// <param name="caption">记录的标题</param>
		/// <param name="img">图片文件</param>
		public TreeViewItem(string ID,string parentID,string caption,string img)
		{	
			iID=ID;
			iParentID=parentID;
			sCaption=caption;
			sImg=img;

			Text=caption;	
			// The root-node form always shows image 0. The image file name is only stored, not
			// loaded here.
			ImageIndex=0;
			SelectedImageIndex=-1;
			Tag = ID;            
		}
		/// <summary>
		/// 本节点的ID
		/// </summary>
		public string ID
		{
			set{iID = value;}
			get{return iID;}
		}
		/// <summary>
		/// 本节点的父节点ID
		/// </summary>
		public string parentID
		{
			set{iParentID = value;}
			get{return iParentID;}
		}
		/// <summary>
		/// 显示的标题文字
		/// </summary>
		public string Caption
		{
			set { sCaption = value; }
			get { return sCaption; }
		}
	}
}
