/*
 * Wraps the model-specific driver from ReadCardCommon behind an isOpen flag. OpenEquipment sets
 * the flag only when a driver exists and opens successfully, and every other operation forwards to
 * the driver only while the flag is set. While closed, GetStoredCardNum leaves its ref arguments
 * unchanged, GetStoredCardMoney returns -1, and the writes and CanWrite return false.
 */
namespace UFIDA.Retail.ReadCardEquipment
{
    /// <summary>
    /// 读卡设备组件：按配置的读卡器型号创建驱动（ReadCardCommon），没有可用的读卡器时不打开，
    /// 读不到卡；打开后的读写都交给驱动。
    /// </summary>
    public class ReadCardBase : IReadCardBase
    {
        /// <summary>
        /// This can be null when no reader model is configured. The isOpen checks keep it from
        /// being called in that case.
        /// </summary>
        private IReadCardCommon equipment;
        private bool isOpen;

        public ReadCardBase()
        {
            equipment = new ReadCardCommon().GetInstanceByProName();
        }

        public ReadCardBase(ReadCardEquipmentConfig config)
        {
            equipment = new ReadCardCommon().GetInstanceByConfigInfo(config);
        }

        public bool OpenEquipment()
        {
            // The && short-circuits, so a null driver gives false without any call.
            isOpen = equipment != null && equipment.OpenEquipment();
            return isOpen;
        }

        public void CloseAllEuipment()
        {
            if (isOpen)
            {
                equipment.CloseAllEuipment();
            }
            // The flag is reset even when the reader was already closed, so a second close does
            // nothing.
            isOpen = false;
        }

        public bool IsOpen()
        {
            return isOpen;
        }

        public void GetStoredCardNum(ref string scid, ref string cardNum)
        {
            if (isOpen)
            {
                equipment.GetStoredCardNum(ref scid, ref cardNum);
            }
        }

        public decimal GetStoredCardMoney()
        {
            return isOpen ? equipment.GetStoredCardMoney() : -1;
        }

        public bool SetStoredCardMoney(decimal money)
        {
            return isOpen && equipment.SetStoredCardMoney(money);
        }

        public bool SetStoredCardPassword(string password)
        {
            return isOpen && equipment.SetStoredCardPassword(password);
        }

        public void Equipmentbeep(int time)
        {
            if (isOpen)
            {
                equipment.Equipmentbeep(time);
            }
        }

        public bool CanWrite
        {
            get { return isOpen && equipment.CanWrite; }
        }
    }
}
