/*
 * The entry point runs the XML check once and ignores its arguments.
 */
namespace setAlertConfig
{
    class Program
    {
        static void Main(string[] args)
        {
            CheckXml.creatXMl();
        }
    }
}
