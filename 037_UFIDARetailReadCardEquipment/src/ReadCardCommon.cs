/*
 * Picks a card-reader implementation by matching the config's ProductType against fixed model
 * strings. Both methods share the same mapping: one reads the config this object creates when
 * built, the other reads a caller-supplied config. Each implementation receives that config object
 * in its constructor.
 */
using UFIDA.Retail.ReadCardEquipment;

namespace UFIDA.Retail.ReadCardEquipment
{
    public class ReadCardCommon
    {
        /// <summary>
        /// Created once per instance and read by GetInstanceByProName. It is never replaced, so
        /// every call sees the same object.
        /// </summary>
        private ReadCardEquipmentConfig configInfo = new ReadCardEquipmentConfig();

        public ReadCardCommon()
        {
        }

        //根据配置 返回设备实例
        public IReadCardCommon GetInstanceByProName()
        {
            // Stays null when ProductType matches no case, including null or differently cased
            // text, since string switch matching is exact.
            IReadCardCommon instanceByDevoce = null;
            switch (configInfo.ProductType)
            {
                case "S8-A":
                case "S8-B":
                    instanceByDevoce = new S8Equipment(configInfo);
                    break;
                // These four model names share one RF35Equipment implementation.
                case "KRF-35":
                case "HRF-35":
                case "RF35":
                case "URF-R330":
                    instanceByDevoce = new RF35Equipment(configInfo);
                    break;
                case "RD-EB":
                    instanceByDevoce = new RDEBEquipment(configInfo);
                    break;
                case "ZK-8000-2":
                    instanceByDevoce = new S70Equipment(configInfo);
                    break;
                // The custom entry hands the config to OtherEquipment, which decides the reader
                // itself.
                case "自定义":
                    instanceByDevoce = OtherEquipment.GetCardReaderEquipment(configInfo);
                    break;
            }

            return instanceByDevoce;
        }

        //根据配置 返回设备实例
        public IReadCardCommon GetInstanceByConfigInfo(ReadCardEquipmentConfig config)
        {
            // Same model-to-class mapping as above, but driven by the caller's config instead of
            // the field.
            IReadCardCommon instanceByDevoce = null;
            switch (config.ProductType)
            {
                case "S8-A":
                case "S8-B":
                    instanceByDevoce = new S8Equipment(config);
                    break;
                case "KRF-35":
                case "HRF-35":
                case "RF35":
                case "URF-R330":
                    instanceByDevoce = new RF35Equipment(config);
                    break;
                case "RD-EB":
                    instanceByDevoce = new RDEBEquipment(config);
                    break;
                case "ZK-8000-2":
                    instanceByDevoce = new S70Equipment(config);
                    break;
                case "自定义":
                    instanceByDevoce = OtherEquipment.GetCardReaderEquipment(config);
                    break;
            }

            return instanceByDevoce;
        }
    }
}
