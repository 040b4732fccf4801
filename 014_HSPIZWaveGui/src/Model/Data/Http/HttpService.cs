namespace HSPI_ZWaveGui.Model.Data.Http
{
	public class HttpService
	{
		private const string BaseUrl = "http://localhost";
		protected string SystemUrl => $"{BaseUrl}:{SystemPort}/";

		/// <summary>
		/// Defaults to 80; set it before reading SystemUrl if the local server listens elsewhere.
		/// </summary>
		public int SystemPort { get; set; } = 80;
	}
}
