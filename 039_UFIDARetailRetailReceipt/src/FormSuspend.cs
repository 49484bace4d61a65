using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt
{
    public partial class FormSuspend : UFormBase
    {
    }
}
