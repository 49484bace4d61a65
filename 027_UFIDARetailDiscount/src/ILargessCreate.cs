/*
 * Base for factories that keep a list of largess handlers; its constructor calls CreateLargess, so
 * a subclass's handler is in the list as soon as the factory is built.
 */
namespace UFIDA.Retail.Discount
{
    public abstract class ILargessCreate
    {
        protected System.Collections.ArrayList largesses = new System.Collections.ArrayList();
        public abstract ILargess CreateLargess();

        public ILargessCreate()
        {
            CreateLargess();
        }

        public System.Collections.ArrayList Largesses
        {
            get { return largesses; }
        }
    }
}
