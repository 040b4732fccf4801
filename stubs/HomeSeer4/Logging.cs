// Stand-in for the HS4 SDK's log levels (HomeSeer.PluginSdk.Logging).
namespace HomeSeer.PluginSdk.Logging
{
    /// <summary>Log levels, lowest first; Warn is the name one part uses for Warning.</summary>
    public enum ELogType
    {
        Trace,
        Debug,
        Info,
        Warning,
        Warn = Warning,
        Error
    }
}
