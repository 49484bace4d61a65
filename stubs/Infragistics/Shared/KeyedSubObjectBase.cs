// Stand-in for Infragistics (Infragistics.Shared): the base of the grid's keyed parts (bands,
// columns, summaries). Written for the program's callers; not the vendor's code.
namespace Infragistics.Shared
{
    public abstract class KeyedSubObjectBase
    {
        private string _key;

        protected KeyedSubObjectBase(string key)
        {
            _key = key ?? string.Empty;
        }

        /// <summary>The name the part is looked up by.</summary>
        public string Key
        {
            get { return _key; }
            set { _key = value ?? string.Empty; }
        }

        /// <summary>Any object the caller attaches.</summary>
        public object Tag { get; set; }

        public override string ToString()
        {
            return _key;
        }
    }
}
