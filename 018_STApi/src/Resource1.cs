using System.IO;

namespace STApi
{
    /// <summary>
    /// The part's resources: capabilities is the capability list (capabilities.json, embedded).
    /// </summary>
    internal static class Resource1
    {
        internal static string capabilities
        {
            get
            {
                using (var reader = new StreamReader(typeof(Resource1).Assembly.GetManifestResourceStream("STApi.capabilities.json")))
                {
                    return reader.ReadToEnd();
                }
            }
        }
    }
}
