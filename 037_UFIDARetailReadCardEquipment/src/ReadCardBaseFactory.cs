/*
 * Hands out ReadCardBase objects typed as IReadCardBase, built either with or without a config.
 */
namespace UFIDA.Retail.ReadCardEquipment
{
    public class ReadCardBaseFactory
    {
        public IReadCardBase GetInstance()
        {
            IReadCardBase _instance = null;
            _instance = new ReadCardBase();
            return _instance;
        }
        /// <summary>
        /// The config is passed straight through to the ReadCardBase constructor.
        /// </summary>
        public IReadCardBase GetInstance(ReadCardEquipmentConfig config)
        {
            IReadCardBase _instance = null;
            _instance = new ReadCardBase(config);
            return _instance;
        }
    }
}
