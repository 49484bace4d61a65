/*
 * Declares an empty child-form controller with one public string field, and a shortcut controller
 * subclass that adds nothing to it.
 */
namespace UFIDA.Retail.RetailReceipt.FormControllers
{
    public class ChildFormController:IChildFormController
    {
	    public string str;
	    public ChildFormController()
	    {
	    }

    }
    
    internal class ShortCutController:ChildFormController,IChildFormController
    {
        public ShortCutController()
        {

        }
    }
}
