/*
 * Builds the plug-in's two settings pages, General and Logging, from current Controller and Logger
 * values, and applies saved pages back to them. GetPages turns each id in PageNames into views
 * through BuildPage, and SavePage dispatches on each view id. Log level lists hold enum names, so
 * SavePage turns a selection index back into a value by its position in Enum.GetValues. A
 * credential change triggers one client reset and a quick poll after all views of the page are
 * applied. The file also holds the conversions between HomeSeer and NLog log levels.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using HomeSeer.Jui.Views;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Logging;
using NLog;

namespace HSPI_HSMyQ
{
    public class JuiSettingsPages
    {
        // id part of the view id defines which tab to place the setting on (just set it for the first setting of a group)

        private const string GeneralPageId = "settings-general";
        private const string LoggingPageId = "settings-logging";

        private const string LogLevelId = "settings-logging.loglevel";
        private const string LogToFileEnabledId = "settings-logging.logtofileenabled";
        private const string FileLogLevelId = "settings-logging.fileloglevel";
        private const string MaxFileSizeId = "settings-logging.maxfilesize";
        private const string MaxArchiveFilesId = "settings-logging.maxarchivefiles";

        private const string PollingIntervalId = "settings-general.pollinginterval";

        private const string UsernameId = "settings-general.username";
        private const string PasswordId = "settings-general.password";
        private const string MyQAccountGroupId = "settings-general.myqaccount";

        public Dictionary<string, string> PageNames { get; protected set; }

        /// <summary>
        /// Shares the plug-in's singleton, so the settings read and written here are the live ones.
        /// </summary>
        private Controller _controller = Controller.GetInstance();

        public JuiSettingsPages()
        {
            this.PageNames = new Dictionary<string, string>();
            PageNames.Add(GeneralPageId, "General");
            PageNames.Add(LoggingPageId, "Logging");
        }

        /// <summary>
        /// Builds one page per PageNames entry; if building one throws, the error is logged and the
        /// pages built so far are returned.
        /// </summary>
        public SettingsCollection GetPages()
        {
            SettingsCollection pages = new SettingsCollection();
            try
            {
                foreach(string pageId in PageNames.Keys)
                {
                    pages.Add(BuildPage(pageId));
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            return pages;
        }

        /// <summary>
        /// An exception from SavePage, such as an unknown view id or a non-numeric value, is logged
        /// and ends the loop, so later pages are not saved. Returns true either way.
        /// </summary>
        public bool SavePages(SettingsCollection pages)
        {
            try
            {
                foreach (var page in pages)
                {
                    SavePage(page);
                }
            }
            catch(Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            return true;
        }

        /// <summary>
        /// Logs an unknown id and returns null for it. The General page shows the stored username
        /// and password as initial values.
        /// </summary>
        private Page BuildPage(string pageId)
        {
            Page page = null;
            switch(pageId)
            {
                case GeneralPageId:
                    ViewGroup myqAccountView = new ViewGroup(MyQAccountGroupId, "MyQ Account");
                    var usernameView = new InputView(UsernameId, "Username", _controller.Username, EInputType.Text);
                    var passwordView = new InputView(PasswordId, "Password", _controller.Password, EInputType.Password);
                    myqAccountView.AddView(usernameView);
                    myqAccountView.AddView(passwordView);

                    var pollingView = new InputView(PollingIntervalId, "Polling Interval (in seconds)", Convert.ToString(_controller.PollInterval), EInputType.Number);;

                    page = PageFactory.CreateSettingsPage(GeneralPageId, PageNames[GeneralPageId])
                        .WithView(myqAccountView)
                        .WithView(pollingView).Page;
                    break;
                case LoggingPageId:
                    List<string> logLevels = Enum.GetNames(typeof(ELogType)).ToList();
                    var logLevelView = new SelectListView(LogLevelId, "Log Level", logLevels);
                    // Finds the index of the current level's name, or -1 if no name matches.
                    // SavePage relies on GetNames and GetValues listing the enum in the same
                    // order.
                    logLevelView.Selection = logLevels.FindIndex((string s) => 
                    {
                        return s == Logger.LogLevel.ToString();
                    });
                    var logToFileView = new ToggleView(LogToFileEnabledId, "Log To File", Logger.LogToFileEnabled);
                    logToFileView.ToggleType = EToggleType.Switch;
                    var fileLogLevelView = new SelectListView(FileLogLevelId, "File Log Level", logLevels);
                    fileLogLevelView.Selection = logLevels.FindIndex((string s) => 
                    {
                        return s == Logger.FileLogLevel.ToString();
                    });
                    var fileSizeView = new InputView(MaxFileSizeId, "Max File Size  (1MB to 100MB)", Convert.ToString(Logger.MaxFileSizeInMB), EInputType.Number);
                    var archiveView = new InputView(MaxArchiveFilesId, "Max Number of Archive Files  (1 to 10)", Convert.ToString(Logger.MaxArchiveFiles), EInputType.Number);

                    page = PageFactory.CreateSettingsPage(LoggingPageId, PageNames[LoggingPageId])
                        .WithView(logLevelView)
                        .WithView(logToFileView)
                        .WithView(fileLogLevelView)
                        .WithView(fileSizeView)
                        .WithView(archiveView).Page;
                    break;
                default:
                    Logger.LogError("Unknown Page ID: {0}", pageId);
                    break;
            }
            return page;
        }

        /// <summary>
        /// Applies each view by its id and returns true. A non-numeric number field or an unknown
        /// view id throws out of this method after the views before it have already been applied.
        /// The client is reset at most once per call, after the loop, even when both username and
        /// password change.
        /// </summary>
        public bool SavePage(Page page)
        {
            bool needsRestart = false;
            foreach (var view in page.Views)
            {
                switch (view.Id)
                {
                    case LogLevelId:
                        SelectListView logLevelView = view as SelectListView;
                        if (logLevelView == null)
                        {
                            continue;
                        }
                        // Uses the selection as a position in the enum's value order; for example,
                        // selecting the second name picks the second value from GetValues.
                        Logger.LogLevel = ((ELogType[])Enum.GetValues(typeof(ELogType)))[logLevelView.Selection];
                        break;
                    case LogToFileEnabledId:
                        ToggleView logToFileEnabledView = view as ToggleView;
                        if (logToFileEnabledView == null)
                        {
                            continue;
                        }
                        Logger.LogToFileEnabled = logToFileEnabledView.IsEnabled;
                        break;
                    case FileLogLevelId:
                        SelectListView fileLogLevelView = view as SelectListView;
                        if (fileLogLevelView == null)
                        {
                            continue;
                        }
                        Logger.FileLogLevel = ((ELogType[])Enum.GetValues(typeof(ELogType)))[fileLogLevelView.Selection];
                        break;
                    case MaxFileSizeId:
                        InputView maxFileSizeView = view as InputView;
                        if (maxFileSizeView == null)
                        {
                            continue;
                        }
                        int maxFileSize = Convert.ToInt32(maxFileSizeView.Value);
                        // Skips out-of-range sizes silently and keeps the old value; for example,
                        // 150 leaves the previous size unchanged.
                        if ((maxFileSize < 1) || (maxFileSize > 100))
                        {
                            continue;
                        }
                        Logger.MaxFileSizeInMB = maxFileSize;
                        break;
                    case MaxArchiveFilesId:
                        InputView maxArchiveFilesView = view as InputView;
                        if (maxArchiveFilesView == null)
                        {
                            continue;
                        }
                        int maxArchiveFiles = Convert.ToInt32(maxArchiveFilesView.Value);
                        if ((maxArchiveFiles < 1) || (maxArchiveFiles > 10))
                        {
                            continue;
                        }
                        Logger.MaxArchiveFiles = maxArchiveFiles;
                        break;
                    case PollingIntervalId:
                        InputView pollingView = view as InputView;
                        if (pollingView == null)
                        {
                            continue;
                        }
                        // The PollInterval setter ignores values below 5 and restarts the timer
                        // when it accepts one.
                        _controller.PollInterval = Convert.ToInt32(pollingView.Value);
                        break;

                    case UsernameId:
                        InputView usernameView = view as InputView;
                        if (usernameView == null)
                        {
                            continue;
                        }
                        // The property saves to the INI file even when the value is unchanged;
                        // only an actual change marks a restart.
                        string oldUsername = _controller.Username;
                        _controller.Username = usernameView.Value;
                        if (oldUsername != _controller.Username)
                        {
                            needsRestart = true;
                        }
                        break;

                    case PasswordId:
                        InputView passwordView = view as InputView;
                        if (passwordView == null)
                        {
                            continue;
                        }
                        string oldPassword = _controller.Password;
                        _controller.Password = passwordView.Value;
                        if (oldPassword != _controller.Password)
                        {
                            needsRestart = true;
                        }
                        break;

                    default:
                        throw new KeyNotFoundException($"Unknown View ID: {view.Id}");
                }
            }

            if (needsRestart)
            {
                // Runs in the background so saving returns at once. ForcePoll(10) then polls right
                // after a successful login, and does nothing if the login failed, since no timer
                // exists then.
                Task.Run(async () =>
                {
                    await _controller.ResetClient();
                    _controller.ForcePoll(10);
                });
            }

            return true;
        }

        private async Task ResetClientAndPoll()
        {
            await _controller.ResetClient();
            _controller.ForcePoll(10);
        }
    }

    /// <summary>
    /// Converts between HomeSeer's ELogType and NLog's LogLevel. Levels not listed fall back to
    /// Info; for example, NLog Fatal becomes Info.
    /// </summary>
    internal static class LogLevelExtension
    {
        public static LogLevel ToNLogLevel(this ELogType level)
        {
            switch (level)
            {
                case ELogType.Trace:
                    return LogLevel.Trace;
                case ELogType.Debug:
                    return LogLevel.Debug;
                case ELogType.Info:
                    return LogLevel.Info;
                case ELogType.Warning:
                    return LogLevel.Warn;
                case ELogType.Error:
                    return LogLevel.Error;
                default:
                    return LogLevel.Info;
            }
        }
        /// <summary>
        /// Compares against NLog's predefined level objects, mapping Warn to Warning.
        /// </summary>
        public static ELogType ToELogType(this LogLevel level)
        {
            if (level == LogLevel.Trace) return ELogType.Trace;
            if (level == LogLevel.Debug) return ELogType.Debug;
            if (level == LogLevel.Info) return ELogType.Info;
            if (level == LogLevel.Warn) return ELogType.Warning;
            if (level == LogLevel.Error) return ELogType.Error;

            return ELogType.Info;
        }
    }
}
