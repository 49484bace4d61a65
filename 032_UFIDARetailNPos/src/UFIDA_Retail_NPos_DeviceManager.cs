/*
 * Looks up the device-management strings (messages, captions and control labels) by key in the
 * assembly's embedded resources. A single ResourceManager is created on first use and shared by
 * every property. Each property fetches its string again on every read, so a change to Culture
 * takes effect on the next read.
 */
namespace UFIDA.Retail.NPos
{
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// 设备管理的本地化字符串（UFIDA.Retail.NPos.DeviceManager.resx）。
    /// </summary>
    internal class UFIDA_Retail_NPos_DeviceManager
    {
        /// <summary>
        /// Null until the ResourceManager getter first runs; after that it holds the one shared
        /// instance.
        /// </summary>
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    // The base name must match the embedded resources' name exactly. If it does
                    // not, construction still succeeds, and GetString throws
                    // MissingManifestResourceException on the first lookup.
                    resourceMan = new ResourceManager("UFIDA.Retail.NPos.UFIDA.Retail.NPos.DeviceManager", typeof(UFIDA_Retail_NPos_DeviceManager).Assembly);
                }
                // Every caller receives the same instance, so resource sets loaded once are
                // reused.
                return resourceMan;
            }
        }

        /// <summary>
        /// Null by default, in which case each GetString call uses the thread's current UI culture;
        /// setting it forces one culture for all lookups. A key with no entry in that culture falls
        /// back to the neutral resources. A key missing everywhere yields null.
        /// </summary>
        internal static CultureInfo Culture { get; set; }

        /// <summary>没有读到设备配置（DeviceConfig.xml），不使用钱箱和客显。</summary>
        internal static string RES_STR_INFO_0002 { get { return ResourceManager.GetString("RES_STR_INFO_0002", Culture); } }

        /// <summary>保存</summary>
        internal static string RES_STR_INFO_0003 { get { return ResourceManager.GetString("RES_STR_INFO_0003", Culture); } }

        /// <summary>删除</summary>
        internal static string RES_STR_INFO_0004 { get { return ResourceManager.GetString("RES_STR_INFO_0004", Culture); } }

        /// <summary>操作失败！</summary>
        internal static string RES_STR_INFO_0005 { get { return ResourceManager.GetString("RES_STR_INFO_0005", Culture); } }

        /// <summary>提示</summary>
        internal static string RES_STR_INFO_0006 { get { return ResourceManager.GetString("RES_STR_INFO_0006", Culture); } }

        /// <summary>检查名称是否重复时出错！</summary>
        internal static string RES_STR_INFO_0007 { get { return ResourceManager.GetString("RES_STR_INFO_0007", Culture); } }

        /// <summary>设备配置文件不存在！</summary>
        internal static string RES_STR_INFO_0008 { get { return ResourceManager.GetString("RES_STR_INFO_0008", Culture); } }

        /// <summary>新增接口信息失败！</summary>
        internal static string RES_STR_INFO_0009 { get { return ResourceManager.GetString("RES_STR_INFO_0009", Culture); } }

        /// <summary>修改接口信息失败！</summary>
        internal static string RES_STR_INFO_0010 { get { return ResourceManager.GetString("RES_STR_INFO_0010", Culture); } }

        /// <summary>删除接口信息失败！</summary>
        internal static string RES_STR_INFO_0011 { get { return ResourceManager.GetString("RES_STR_INFO_0011", Culture); } }

        /// <summary>请填写名称、接口类名、装配件名称、界面接口类名称和界面装配件名称！</summary>
        internal static string RES_STR_INFO_0012 { get { return ResourceManager.GetString("RES_STR_INFO_0012", Culture); } }

        /// <summary>信息不完整</summary>
        internal static string RES_STR_INFO_0013 { get { return ResourceManager.GetString("RES_STR_INFO_0013", Culture); } }

        /// <summary>接口信息已保存。</summary>
        internal static string RES_STR_INFO_0014 { get { return ResourceManager.GetString("RES_STR_INFO_0014", Culture); } }

        /// <summary>名称已存在，请换一个名称！</summary>
        internal static string RES_STR_INFO_0015 { get { return ResourceManager.GetString("RES_STR_INFO_0015", Culture); } }

        /// <summary>名称重复</summary>
        internal static string RES_STR_INFO_0016 { get { return ResourceManager.GetString("RES_STR_INFO_0016", Culture); } }

        /// <summary>读取设备信息失败！</summary>
        internal static string RES_STR_INFO_0037 { get { return ResourceManager.GetString("RES_STR_INFO_0037", Culture); } }

        /// <summary>新增设备失败！</summary>
        internal static string RES_STR_INFO_0038 { get { return ResourceManager.GetString("RES_STR_INFO_0038", Culture); } }

        /// <summary>删除设备失败！</summary>
        internal static string RES_STR_INFO_0039 { get { return ResourceManager.GetString("RES_STR_INFO_0039", Culture); } }

        /// <summary>检查设备代码是否重复时出错！</summary>
        internal static string RES_STR_INFO_0040 { get { return ResourceManager.GetString("RES_STR_INFO_0040", Culture); } }

        /// <summary>修改设备失败！</summary>
        internal static string RES_STR_INFO_0041 { get { return ResourceManager.GetString("RES_STR_INFO_0041", Culture); } }

        /// <summary>设备信息已保存。</summary>
        internal static string RES_STR_INFO_0042 { get { return ResourceManager.GetString("RES_STR_INFO_0042", Culture); } }

        /// <summary>设备管理</summary>
        internal static string RES_STR_INFO_0043 { get { return ResourceManager.GetString("RES_STR_INFO_0043", Culture); } }

        /// <summary>设备管理代码已存在，请换一个代码！</summary>
        internal static string RES_STR_INFO_0044 { get { return ResourceManager.GetString("RES_STR_INFO_0044", Culture); } }

        /// <summary>设备信息已修改。</summary>
        internal static string RES_STR_INFO_0045 { get { return ResourceManager.GetString("RES_STR_INFO_0045", Culture); } }

        /// <summary>设备管理代码：</summary>
        internal static string RES_STR_CONTROL_EquipmentMsg_label1_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_EquipmentMsg_label1_Text", Culture); } }

        /// <summary>设备管理名称：</summary>
        internal static string RES_STR_CONTROL_EquipmentMsg_label2_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_EquipmentMsg_label2_Text", Culture); } }

        /// <summary>确定</summary>
        internal static string RES_STR_CONTROL_EquipmentMsg_Set_but_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_EquipmentMsg_Set_but_Text", Culture); } }

        /// <summary>设备管理代码：</summary>
        internal static string RES_STR_CONTROL_EquipmentMsg_label3_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_EquipmentMsg_label3_Text", Culture); } }

        /// <summary>设备管理</summary>
        internal static string RES_STR_CONTROL_EquipmentMsg_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_EquipmentMsg_Text", Culture); } }

        /// <summary>装 配 件 名 称：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_Label5_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_Label5_Text", Culture); } }

        /// <summary>接  口  类  名：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_Label2_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_Label2_Text", Culture); } }

        /// <summary>名          称：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_Label1_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_Label1_Text", Culture); } }

        /// <summary>界面接口类名称：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_label3_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_label3_Text", Culture); } }

        /// <summary>界面装配件名称：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_label4_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_label4_Text", Culture); } }

        /// <summary>原    名    称：</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_label6_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_label6_Text", Culture); } }

        /// <summary>设置为选定状态</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_Enabled_Chk_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_Enabled_Chk_Text", Culture); } }

        /// <summary>接口信息设置</summary>
        internal static string RES_STR_CONTROL_InfaceMsg_Text { get { return ResourceManager.GetString("RES_STR_CONTROL_InfaceMsg_Text", Culture); } }
    }
}
