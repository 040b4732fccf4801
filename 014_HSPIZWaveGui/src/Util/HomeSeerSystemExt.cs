/*
 * Reads the HomeSeer web server port from the Settings section of settings.ini. A missing
 * gWebSvrPort key or a non-numeric value ends in an exception. Every failure is logged and
 * rethrown wrapped, with the original kept as the inner exception.
 */
using HomeSeer.PluginSdk;
using QuareVio;
using System;
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Util
{
	public static class HomeSeerSystemExt
	{
		/// <summary>
		/// Gets the HomeSeer web server port
		/// </summary>
		/// <param name="system"></param>
		/// <returns></returns>
		public static int GetSystemPort(this IHsController system)
		{
			try
			{
				var settingsIni = system.GetIniSection("Settings", "settings.ini");
				if (!settingsIni.ContainsKey("gWebSvrPort"))
					throw new KeyNotFoundException(
						"The setting gWebSvrPort was not found in settings.ini. System is probably using port 80");

				// Convert.ToInt32 throws FormatException on non-numeric text, which the catch
				// below wraps in the same way as the missing-key case.
				return Convert.ToInt32(settingsIni["gWebSvrPort"]);
			}
			catch (Exception ex)
			{
				QuareVio.Logging.Log(ex, "Error while getting system port.");
				throw new Exception("Error while getting system port - " + ex.Message, ex);
			}
		}
	}
}
