namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License.My
{
    /// <summary>The project's settings class, which My.Settings gives; the project keeps no settings.</summary>
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase
    {
        static readonly MySettings defaultInstance = (MySettings)Synchronized(new MySettings());

        public static MySettings Default
        {
            get { return defaultInstance; }
        }
    }
}
