/*
 * Entry point: creates the plugin, keeps it in a static field, and connects it using the
 * command-line arguments.
 */
namespace HSPI_ZWaveGui
{
	class Program
	{
		internal static HSPI plugin;

		public static void Main(string[] args)
		{
			plugin = new HSPI();
			plugin.Connect(args);
		}
	}
}
