namespace UFIDA.Retail.ReadCardEquipment
{
    /// <summary>
    /// 读卡设备组件：读卡界面使用的读卡器（储值卡的卡内编号、卡号、余额、密码）。
    /// </summary>
    public interface IReadCardBase
    {
        /// <summary>打开读卡设备；没有配置读卡器或打开失败时返回 false</summary>
        bool OpenEquipment();
        /// <summary>关闭读卡设备</summary>
        void CloseAllEuipment();
        /// <summary>读卡设备是否已打开</summary>
        bool IsOpen();
        /// <summary>读取卡内编号(SCID)与卡号；读卡器上没有卡时两者不变</summary>
        void GetStoredCardNum(ref string scid, ref string cardNum);
        /// <summary>读取卡内余额</summary>
        decimal GetStoredCardMoney();
        /// <summary>写入卡内余额</summary>
        bool SetStoredCardMoney(decimal money);
        /// <summary>写入卡密码（已加密）</summary>
        bool SetStoredCardPassword(string password);
        /// <summary>蜂鸣</summary>
        void Equipmentbeep(int time);
        /// <summary>读卡器上的卡是否可写（IC卡）</summary>
        bool CanWrite { get; }
    }
}
