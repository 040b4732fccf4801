/*
 * Entry point: creates the plug-in object and connects it with the command-line arguments.
 */
namespace HSPI_SmartThings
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
