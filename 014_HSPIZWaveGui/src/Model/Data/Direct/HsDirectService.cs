/*
 * Answers IHsJsonDataApi queries by calling the HomeSeer controller directly. Each method writes
 * any exception to the console and rethrows it, so callers still see the failure.
 */
using System;
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HSPI_ZWaveGui.Model.Data.Api;

namespace HSPI_ZWaveGui.Model.Data.Direct
{
    public class HsDirectService : DirectService, IHsJsonDataApi
	{
		public HsDirectService(IHsController homeSeerSystem) : base(homeSeerSystem)
		{
		}

		public async Task<string> GetHsVersionAsync()
		{
			try
			{
				throw new NotImplementedException();
			}
			catch(Exception ex)
			{
				Console.WriteLine(ex);
				throw;
			}
        }

		public async Task<string> GetZWavePluginVersionAsync()
		{
			try
			{
				// The lookup runs synchronously, so the returned task has already finished.
				return _homeSeerSystem.GetPluginVersionByName("Z-Wave");
			}
			catch(Exception ex)
			{
				Console.WriteLine(ex);
				throw;
			}
        }
	}
}
