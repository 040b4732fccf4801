/*
 * Caches the Z-Wave interface list fetched from the ZWaveService API for two minutes and tracks
 * which enabled interface is the target. Synchronous callers wait on a fetch through the base
 * class's WaitForRequest and read its Result, while QueueGetInterfacesAsync hands a listener to
 * QueueRequest. Each fetch refreshes the list and the timestamp. When no target is set yet, the
 * fetch resolves one from ConfigDataStore, falling back to the first enabled interface in sorted
 * order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using QuareVio.DataStores;
using HSPI_ZWaveGui.Model.ZWave;

namespace HSPI_ZWaveGui.Model.Data
{
	public class ZWaveInterfaceDataStore : DataStore
	{
		public interface IHasInterfacesListener : IDataListener
		{
			void OnInterfacesLoad(bool hasInterfaces);
		}

		public interface IGetInterfacesListener : IDataListener
		{
			void OnInterfacesLoad(List<ZwaveInterface> zwaveInterfaces);
		}

		private static ZWaveInterfaceDataStore _singleInstance;

		private const double CacheTimeoutMinutes = 2.0;

		private InterfacesList _interfaces;
		/// <summary>
		/// Set to now, but the cache checks also require _interfaces to be non-null, so the first
		/// call still fetches.
		/// </summary>
		private DateTime _lastInterfaceRequest = DateTime.Now;
		public string TargetInterfaceUnique { get; private set; } = "";

		public static ZWaveInterfaceDataStore GetInstance()
		{
			if(_singleInstance == null)
			{
				_singleInstance = new ZWaveInterfaceDataStore();
			}

			return _singleInstance;
		}

		private static HSPI_ZWaveGui.Model.Data.Api.IZWaveDataApi DataService =>
								ZWaveDataService.GetInstance().ZWaveService;
		private static ConfigDataStore ConfigDataService => ConfigDataStore.GetInstance();

		/// <summary>
		/// Rebuilt on each access from the current list, with enabled interfaces keyed by Unique.
		/// Two enabled entries sharing a unique make ToDictionary throw, and a null list gives an
		/// empty map.
		/// </summary>
		private Dictionary<string, ZwaveInterface> _enabledInterfaceMap => 
			(_interfaces
				?.List
				?.FindAll(iFace => !iFace.Disabled)
				?.ToDictionary(iFace => iFace.Unique)) ?? new Dictionary<string, ZwaveInterface>();

		public SortedList<string, ZwaveInterface> SortedEnabledInterfaces => new SortedList<string, ZwaveInterface>(_enabledInterfaceMap);

		private bool _hasEnabledInterfaces => _enabledInterfaceMap.Count > 0;
		public ZwaveInterface TargetInterface
		{
			get
			{
				// Null until a fetch resolves a target, or when the stored target is no longer
				// among the enabled interfaces.
				if(!_enabledInterfaceMap.ContainsKey(TargetInterfaceUnique))
				{
					return null;
				}

				return _enabledInterfaceMap[TargetInterfaceUnique];
			}
		}

		public ZWaveInterfaceDataStore(int threadCount = 1): base(threadCount){}

		public bool HasEnabledInterfaces()
		{
			if(_interfaces != null)
			{
				if(DateTime.Now.Subtract(_lastInterfaceRequest).TotalMinutes <
					CacheTimeoutMinutes)
				{
					return _hasEnabledInterfaces;
				}
			}

			return WaitForRequest(RequestHasEnabledInterfacesAsync()).Result;
		}

		public List<ZwaveInterface> GetInterfaces(bool noCache = false)
		{
			if(!noCache &&
				_interfaces != null)
			{
				if(DateTime.Now.Subtract(_lastInterfaceRequest).TotalMinutes <
					CacheTimeoutMinutes)
				{
					return _interfaces.List;
				}
			}

			return WaitForRequest(RequestGetInterfacesAsync()).Result;
		}

		public void QueueGetInterfacesAsync(IGetInterfacesListener listener)
		{
			if(_interfaces != null)
			{
				if(DateTime.Now.Subtract(_lastInterfaceRequest).TotalMinutes <
					CacheTimeoutMinutes)
				{
					// On a cache hit the listener is called at once on the calling thread instead
					// of being queued.
					listener.OnInterfacesLoad(_interfaces.List);
					return;
				}
			}

			QueueRequest(listener, RequestInterfacesAsync(listener));
		}

		public void SetTargetInterfaceByIndex(int index)
		{
			// The index is a position in SortedEnabledInterfaces, the same order the settings page
			// uses for its selected index; the choice is persisted through ConfigDataStore.
			if(index >= _enabledInterfaceMap.Count)
			{
				throw new ArgumentOutOfRangeException(nameof(index));
			}

			var iFace = SortedEnabledInterfaces.ElementAt(index).Value;
			TargetInterfaceUnique = iFace.Unique;
			ConfigDataService.SetTargetInterfaceUnique(TargetInterfaceUnique);
		}

		private async Task<bool> RequestHasEnabledInterfacesAsync()
		{
			try
			{
				await RequestInterfacesAsync();

				return _hasEnabledInterfaces;
			}
			catch(Exception ex)
			{
				QuareVio.Logging.Log(ex, "");
				throw;
			}
		}

		private async Task<List<ZwaveInterface>> RequestGetInterfacesAsync()
		{
			try
			{
				await RequestInterfacesAsync();
				return _interfaces.List;
			}
			catch(Exception ex)
			{
				QuareVio.Logging.Log(ex, "");
				throw;
			}
		}

		private async Task RequestInterfacesAsync(IDataListener listener = null)
		{
			try
			{
				_interfaces = await DataService.GetZWaveInterfacesAsync();
				_lastInterfaceRequest = DateTime.Now;

				// The target is resolved only while it is empty; once set, later fetches keep it.
				// Example: a saved unique of "" with enabled uniques "z" and "a" picks "a" and
				// saves it back.
				if(_hasEnabledInterfaces &&
				   string.IsNullOrWhiteSpace(TargetInterfaceUnique))
				{
					TargetInterfaceUnique = ConfigDataService.GetTargetInterfaceUnique();
					if(string.IsNullOrWhiteSpace(TargetInterfaceUnique) ||
					   !_enabledInterfaceMap.ContainsKey(TargetInterfaceUnique))
					{
						TargetInterfaceUnique = SortedEnabledInterfaces.Values[0].Unique;
						ConfigDataService.SetTargetInterfaceUnique(TargetInterfaceUnique);
					}
				}

				switch(listener)
				{
					case null:
						return;
					case IHasInterfacesListener hasListener:
						// Reports whether the full list, disabled interfaces included, has any
						// entries; a null list yields false.
						hasListener.OnInterfacesLoad((_interfaces.List?.Count > 0));
						break;
					case IGetInterfacesListener getListener:
						getListener.OnInterfacesLoad(_interfaces.List);
						break;
					default:
						listener.OnRequestComplete(this);
						break;
				}
			}
			catch(Exception ex)
			{
				QuareVio.Logging.Log(ex, "");
				throw;
			}
		}
	}
}
