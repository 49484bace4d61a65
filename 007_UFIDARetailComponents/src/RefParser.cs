/*
 * Value type pairing an IRefParser instance with Name, Target, ParserType, TypeName and
 * Cached/Enabled flags.
 */
namespace UFIDA.Retail.Components
{
    public struct RefParser
    {
        public string Name, Target, ParserType;
        public bool Cached;
        public bool Enabled;
        public string TypeName;
        public IRefParser Parser;
    }
}
