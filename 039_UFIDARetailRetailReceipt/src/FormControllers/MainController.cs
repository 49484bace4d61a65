/*
 * An internal controller that holds no state; its only member is an empty constructor.
 */
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Common;

namespace UFIDA.Retail.RetailReceipt.FormControllers
{
    internal class MainController
    {
        public MainController()
        { }
    }
}
