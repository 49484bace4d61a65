/*
 * Carries a locate request's column name, typed text and target index to event handlers; Found is
 * not set by the constructor and starts false.
 */
using System;

namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 定位输入改变事件参数
	/// </summary>
	public class LocateInputChangedEventArgs : EventArgs
	{
		public string ColumnName;
		public string InputText;
		public int LocateIndex;
		public bool Found;
		public LocateInputChangedEventArgs(string columnName, string inputText, int locateIndex)
		{
			ColumnName = columnName;
			InputText = inputText;
			LocateIndex = locateIndex;
		}
	}
}
