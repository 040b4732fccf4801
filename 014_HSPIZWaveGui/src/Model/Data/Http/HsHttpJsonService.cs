/*
 * Both IHsJsonDataApi methods refuse the call. Each throws NotSupportedException inside a try,
 * prints it to the console and rethrows it, so awaiting either one fails. Obsolete with error set
 * makes any code that names the class or its methods fail to compile.
 */
using System;
using System.Threading.Tasks;
using HSPI_ZWaveGui.Model.Data.Api;

namespace HSPI_ZWaveGui.Model.Data.Http
{
	[Obsolete("This class depends on the Refit package which is not being used for compatibility reasons", true)]
	public class HsHttpJsonService : HttpService, IHsJsonDataApi
	{
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<string> GetHsVersionAsync()
		{
			try
			{
				throw new NotSupportedException("This method depends on the Refit package which is not being used for compatibility reasons");
			}
			catch (Exception e)
			{
				Console.WriteLine(e);
				// Because the method is async, the rethrown exception is stored in the returned
				// task and surfaces only when it is awaited.
				throw;
			}
		}

		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<string> GetZWavePluginVersionAsync()
		{
			try
			{
				throw new NotSupportedException("This method depends on the Refit package which is not being used for compatibility reasons");
			}
			catch (Exception e)
			{
				Console.WriteLine(e);
				throw;
			}
		}
	}
}
