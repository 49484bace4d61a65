/*
 * Adds a Tag property to the WinForms status bar panel, so that each panel can carry any
 * caller-supplied object.
 */
namespace UFIDA.Retail.Components
{
	using System.Windows.Forms;

	/// <summary>
	/// 自定义StatusBarPanel类。
	/// 其中增加属性Tag标记。
	/// </summary>
	public class MyStatusBarPanel : StatusBarPanel
	{
		private object m_oTag;
		public object Tag
		{
			get { return m_oTag;}
			set { m_oTag = value; }
		}
	}
}
