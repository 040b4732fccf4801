// The HS4 plug-ins' own logging settings: levels and log file, kept in the plug-in's INI file (linked by the parts that have a Controller and HSTarget).
using System;
using System.IO;
using HomeSeer.PluginSdk.Logging;
using NLog.Config;
using NLog.Targets;

/// <summary>
/// The log goes to HomeSeer's log through the part's HSTarget and, when enabled, to
/// Logs/&lt;plug-in&gt;.log under HomeSeer's folder. The settings live in section LOGGING of Controller.IniFile.
/// </summary>
public static partial class Logger
{
    /// <summary>
    /// All keys below are stored in this section of the plug-in's INI file.
    /// </summary>
    private const string IniSection = "LOGGING";
    public const ELogType LogLevelDebug = ELogType.Debug;
    /// <summary>
    /// These starting values are passed to Read as defaults, so any key missing from the INI keeps
    /// them.
    /// </summary>
    private static ELogType _logLevel = ELogType.Info;
    private static ELogType _fileLogLevel = ELogType.Debug;
    private static bool _logToFileEnabled;
    private static int _maxFileSizeInMB = 10;
    private static int _maxArchiveFiles = 2;
    /// <summary>
    /// Save does nothing while this is false: setters used before Init only change the field, and
    /// setters used after Shut neither write the INI nor rebuild NLog.
    /// </summary>
    private static bool _initialized;

    public static ELogType LogLevel
    {
        get => _logLevel;
        // Each setter stores the value first, because Save ends with Configure, which reads the
        // fields to build the new NLog rules.
        set { _logLevel = value; Save("loglevel", value.ToString()); }
    }

    public static ELogType FileLogLevel
    {
        get => _fileLogLevel;
        set { _fileLogLevel = value; Save("fileloglevel", value.ToString()); }
    }

    public static bool LogToFileEnabled
    {
        get => _logToFileEnabled;
        set { _logToFileEnabled = value; Save("logtofileenabled", value.ToString()); }
    }

    public static int MaxFileSizeInMB
    {
        get => _maxFileSizeInMB;
        set { _maxFileSizeInMB = value; Save("maxfilesize", value.ToString()); }
    }

    public static int MaxArchiveFiles
    {
        get => _maxArchiveFiles;
        set { _maxArchiveFiles = value; Save("maxarchivefiles", value.ToString()); }
    }

    /// <summary>Reads the settings from the INI file and starts logging; the host must be set first.</summary>
    public static void Init()
    {
        // Text in the INI that is not an ELogType name, a boolean or an integer makes these calls
        // throw; _initialized then stays false and Configure is not run.
        _logLevel = (ELogType)Enum.Parse(typeof(ELogType), Read("loglevel", _logLevel.ToString()));
        _fileLogLevel = (ELogType)Enum.Parse(typeof(ELogType), Read("fileloglevel", _fileLogLevel.ToString()));
        _logToFileEnabled = Convert.ToBoolean(Read("logtofileenabled", _logToFileEnabled.ToString()));
        _maxFileSizeInMB = Convert.ToInt32(Read("maxfilesize", _maxFileSizeInMB.ToString()));
        _maxArchiveFiles = Convert.ToInt32(Read("maxarchivefiles", _maxArchiveFiles.ToString()));
        // Set only after all five reads have succeeded, so later setter changes are saved and
        // applied.
        _initialized = true;
        Configure();
    }

    public static void Shut()
    {
        _initialized = false;
        // Flush comes first so buffered events still reach their targets before clearing the
        // configuration removes them.
        NLog.LogManager.Flush();
        NLog.LogManager.Configuration = null;
    }

    /// <summary>
    /// Each read asks the HomeSeer host and uses the INI file named by Controller.IniFile.
    /// </summary>
    private static string Read(string key, string defaultValue) =>
        Controller.GetInstance().HS.GetINISetting(IniSection, key, defaultValue, Controller.GetInstance().IniFile);

    private static void Save(string key, string value)
    {
        if (!_initialized) return;
        Controller.GetInstance().HS.SaveINISetting(IniSection, key, value, Controller.GetInstance().IniFile);
        Configure();
    }

    private static void Configure()
    {
        // A fresh configuration is built on each call and replaces the whole previous one, so an
        // earlier file target does not stay active once file logging is turned off.
        var config = new LoggingConfiguration();
        var hsTarget = new HSTarget { Layout = "${message}" };
        // The range runs up to Fatal, so a level of Info also passes Warn, Error and Fatal and
        // drops Debug and Trace.
        config.AddRule(_logLevel.ToNLogLevel(), NLog.LogLevel.Fatal, hsTarget);
        if (_logToFileEnabled)
        {
            // For an app path /hs and IniFile "X.ini" the log is /hs/Logs/X.log. The size is
            // computed in long because, for example, 2048 MB would be 2^31 bytes, one past int's
            // range.
            var fileTarget = new FileTarget("file")
            {
                FileName = Path.Combine(Controller.GetInstance().HS.GetAppPath(), "Logs", Path.GetFileNameWithoutExtension(Controller.GetInstance().IniFile) + ".log"),
                Layout = "${longdate} ${level:uppercase=true} ${message}",
                ArchiveAboveSize = _maxFileSizeInMB * 1024L * 1024L,
                MaxArchiveFiles = _maxArchiveFiles
            };
            // The file has its own lower bound, separate from the one for HomeSeer's log.
            config.AddRule(_fileLogLevel.ToNLogLevel(), NLog.LogLevel.Fatal, fileTarget);
        }
        // Assigning the configuration makes NLog apply the new rules to existing loggers, _log
        // included.
        NLog.LogManager.Configuration = config;
    }
}
