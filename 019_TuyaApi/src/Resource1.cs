using System.IO;

namespace TuyaApi
{
    /// <summary>
    /// Resources of the library: functions is the category data file Resources/functions.json
    /// (standard functions of each device category), embedded in the assembly.
    /// </summary>
    internal class Resource1
    {
        internal static string functions
        {
            get
            {
                using (var stream = typeof(Resource1).Assembly.GetManifestResourceStream("TuyaApi.Resources.functions.json"))
                using (var reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
        }
    }
}
