/*
 * Declares shared types for the retail receipt: enums for receipt usage modes, presell sources and
 * presell actions, an IApply interface with a single Apply method, IFontSetter for reading and
 * replacing fonts, and the AddNoteEventHandler delegate that carries a note's date and text as
 * strings.
 */
using System.Drawing;
using System.Windows.Forms;

namespace UFIDA.Retail.RetailReceipt
{
	/// <summary>
	/// 为零售小票设置的各种方式
	/// </summary>
	public enum UsingType
	{
		ForDiscount = 0,
		ForReturnUnkown = 1,
		ForReturnMustRefer = 2,
		ForReturnNormal=3,
		ForCanNegative = 4,
		ForOpenCashDrawer=5,
		ForDeleteRow = 6
	}

	/// <summary>
	/// PresellType 预售商品来踪
	/// </summary>
	public enum PresellType
	{
		Self = 0,
		OtherStoreSupport = 1,
		OtherOrganSupport = 2,

	}
	
	/// <summary>
	/// PresellOption 预售处理类型
	/// </summary>
	public enum PresellOption
	{
		Presell = 0,
		Shipment = 1,
		PresellBack = 2
	}

	public interface IApply
	{
		void Apply();
	}

	/// <summary>
	/// 字体
	/// </summary>
	public interface IFontSetter
	{
		/// <summary>
		/// Each property is read-write, so an implementer must allow the font for each region to be
		/// replaced.
		/// </summary>
		System.Drawing.Font FontBillDate
		{
			get;
			set;
		}

		System.Drawing.Font FontGridAlternatingRow
		{
			get;
			set;
		}

		System.Drawing.Font FontGridCaption
		{
			get;
			set;
		}

		System.Drawing.Font FontGridRow
		{
			get;
			set;
		}

		System.Drawing.Font FontShortCut
		{
			get;
			set;
		}

		System.Drawing.Font FontStoreName
		{
			get;
			set;
		}

		System.Drawing.Font FontTotal
		{
			get;
			set;
		}
	}
    /// <summary>
    /// 代表添加备注消息成功的委托
    /// </summary>
    /// <param name="noteDate">添加的日期</param>
    /// <param name="note">添加的内容</param>
    public delegate void AddNoteEventHandler(string noteDate, string note);
}
