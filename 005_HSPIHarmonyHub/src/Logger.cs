// The HS4 plug-ins' own logging class (parts 004, 005, 006, 009, 010, 011, 012 link this one file).
using System;
using HomeSeer.PluginSdk.Logging;

/// <summary>
/// Writes the plug-in's log through NLog. It stands in the global namespace so that it wins over
/// NLog.Logger in files that import NLog; LoggerSettings.cs configures it.
/// </summary>
public static partial class Logger
{
    private static readonly NLog.Logger _log = NLog.LogManager.GetLogger("Plugin");

    public static void LogTrace(string format, params object[] args) => Log(NLog.LogLevel.Trace, format, args);

    public static void LogDebug(string format, params object[] args) => Log(NLog.LogLevel.Debug, format, args);

    public static void LogInfo(string format, params object[] args) => Log(NLog.LogLevel.Info, format, args);

    public static void LogWarning(string format, params object[] args) => Log(NLog.LogLevel.Warn, format, args);

    public static void LogError(string format, params object[] args) => Log(NLog.LogLevel.Error, format, args);

    /// <summary>A message without arguments is written as it is, braces included.</summary>
    private static void Log(NLog.LogLevel level, string format, object[] args)
    {
        if (args == null || args.Length == 0)
            _log.Log(level, format);
        else
            _log.Log(level, string.Format(format, args));
    }
}
