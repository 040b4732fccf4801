/*
 * Starts the plug-in and connects it to HomeSeer using the command-line arguments.
 */
namespace HSPI_Tuya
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
