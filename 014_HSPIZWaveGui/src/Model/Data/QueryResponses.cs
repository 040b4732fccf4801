/*
 * Field-only response containers: a text Response and a Result flag, extended with an interface
 * Unique or with diagnostic status and log.
 */
namespace HSPI_ZWaveGui.Model.Data
{
	public class JsonResponse
	{
		public string Response;
		public bool Result;
	}

	public class JsonResponseAddInterface : JsonResponse
	{
		public string Unique;
	}

	public class JsonResponseDeviceDiagStatus : JsonResponse
	{
		public bool IsRunning;
		public bool Success;
		public string Log;
	}
}
