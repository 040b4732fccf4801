/*
 * Implements IZWaveDataApi with nine methods that all refuse the call. In each one, the throw
 * inside the try is caught, written out with Console.WriteLine and rethrown, so every returned
 * task faults with NotSupportedException. No request is sent to the SystemUrl inherited from
 * HttpService. The class and each method carry Obsolete with error set, so code that names them
 * does not compile.
 */
using System;
using System.Threading.Tasks;
using HSPI_ZWaveGui.Model.Data.Api;
using HSPI_ZWaveGui.Model.ZWave;

namespace HSPI_ZWaveGui.Model.Data.Http
{
	[Obsolete("This class depends on the Refit package which is not being used for compatibility reasons", true)]
	public class ZwaveHttpService : HttpService, IZWaveDataApi
	{
		/// <summary>
		/// Returns a faulted task instead of an InterfacesList. The async keyword puts the throw
		/// into the task, so a caller sees it only on await.
		/// </summary>
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<InterfacesList> GetZWaveInterfacesAsync()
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

		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> GetZWaveStatusAsync()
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

		/// <summary>
		/// The unique argument is never read, so any value, null included, ends in the same
		/// NotSupportedException.
		/// </summary>
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveStartAddAsync(string unique)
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

		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveStartRemoveAsync(string unique)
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

		/// <summary>
		/// Neither func nor unique is inspected, so no function name is checked before the
		/// exception.
		/// </summary>
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveStartFunctionAsync(string func, string unique)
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

		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveAbortProcessAsync()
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

		/// <summary>
		/// Gives no running or not-running answer: awaiting it throws instead of yielding a
		/// JsonResponse, so a loop polling it would fail on its first check.
		/// </summary>
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveProcessIsRunningAsync()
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

		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponse> ZWaveClearStatusAsync()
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

		/// <summary>
		/// As in the other methods, unique is ignored and no JsonResponseResult is ever built.
		/// </summary>
		[Obsolete("This method depends on the Refit package which is not being used for compatibility reasons", true)]
		public async Task<JsonResponseResult> GetZWaveProcessResultAsync(string unique)
		{
			try
			{
				throw new NotSupportedException("This method depends on the Refit package which is not being used for compatibility reasons");
			}
			catch (Exception e)
			{
				Console.WriteLine(e);
				// A bare throw rethrows the caught exception with its original stack trace. The
				// exception is printed once per call and then still reaches the awaiting caller.
				throw;
			}
		}
	}
}
