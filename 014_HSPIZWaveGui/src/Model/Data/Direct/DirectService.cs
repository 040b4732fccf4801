/*
 * Holds the HomeSeer controller for subclasses, which alone can construct it through the protected
 * constructor.
 */
using HomeSeer.PluginSdk;

namespace HSPI_ZWaveGui.Model.Data.Direct
{
	public class DirectService
	{
		protected readonly IHsController _homeSeerSystem;

		protected DirectService(IHsController homeSeerSystem)
		{
			_homeSeerSystem = homeSeerSystem;
		}
	}
}
