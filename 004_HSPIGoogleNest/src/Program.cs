/*
 * Main creates the plug-in and hands its command-line arguments to Connect.
 */
namespace HSPI_GoogleNest
{
    static class Program
    {
        static HSPI _plugin;

        public static void Main(string[] args)
        {
            _plugin = new HSPI();
            _plugin.Connect(args);
        }
    }
}
