/*
 * Exposes the shared default MySettings instance through a static Settings property, so every
 * caller reaches one settings object.
 */
namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License.My
{
	[global::Microsoft.VisualBasic.HideModuleName()]
	[global::System.Diagnostics.DebuggerNonUserCode()]
	internal static class MySettingsProperty
	{
		[global::System.ComponentModel.Design.HelpKeyword("My.Settings")]
		internal static MySettings Settings
		{
			get
			{
				return MySettings.Default;
			}
		}
	}
}
