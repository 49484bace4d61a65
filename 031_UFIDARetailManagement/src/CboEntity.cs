/*
 * Plain holder pairing a display text with a value string, both freely settable.
 */
namespace UFIDA.Retail.Management
{
	public class CboEntity
	{
		private string text;

		public string Text
		{
			get{ return text; }
			set{ text = value; }
		}

		private string value;

		public string Value
		{
			get{ return this.value; }
			set{ this.value = value; }
		}

	}
}
