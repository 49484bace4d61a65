namespace UFIDA.Retail.ReadCardEquipment
{
    /// <summary>
    /// 读卡器驱动：每种读卡器型号（ReadCardCommon 按配置的型号创建，自定义型号由 OtherEquipment
    /// 从插件程序集创建）提供的读写操作，ReadCardBase 通过它操作读卡器。
    /// </summary>
    public interface IReadCardCommon : IReadCardBase
    {
    }
}
