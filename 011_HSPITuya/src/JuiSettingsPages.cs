/*
 * Builds the plugin's two settings pages, General and Logging, from the current polling interval
 * and logger settings, and writes edited values back. GetPages walks PageNames and asks BuildPage
 * for each page. SavePages hands each page to SavePage, which matches every view by its ID and
 * copies its value into the controller or the logger. The view IDs used when building must match
 * the cases in SavePage's switch, so a changed constant has to stay the same in both places.
 * Exceptions in either direction are logged, not passed to the caller.
 */
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Logging;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using ELogType = HomeSeer.PluginSdk.Logging.ELogType;

namespace HSPI_Tuya
{
    public class JuiSettingsPages
    {
        /// <summary>
        /// Page IDs double as the keys of PageNames. View IDs carry their page ID as a prefix and
        /// are matched again in SavePage.
        /// </summary>
        private const string GeneralPageId = "settings-general";
        private const string LoggingPageId = "settings-logging";
        private const string LogLevelId = "settings-logging.loglevel";
        private const string LogToFileEnabledId = "settings-logging.logtofileenabled";
        private const string FileLogLevelId = "settings-logging.fileloglevel";
        private const string MaxFileSizeId = "settings-logging.maxfilesize";
        private const string MaxArchiveFilesId = "settings-logging.maxarchivefiles";
        private const string PollingIntervalId = "settings-general.pollinginterval";

        /// <summary>
        /// Maps each page ID to the title shown for it; its keys decide which pages GetPages
        /// builds.
        /// </summary>
        public Dictionary<string, string> PageNames { get; protected set; }

        /// <summary>
        /// Shared controller instance: its PollInterval is read when the General page is built and
        /// written when it is saved.
        /// </summary>
        Controller _controller = Controller.GetInstance();
        public JuiSettingsPages()
        {
            PageNames = new Dictionary<string, string>();
            PageNames.Add(GeneralPageId, "General");
            PageNames.Add(LoggingPageId, "Logging");
        }

        /// <summary>
        /// An exception stops the loop and is logged, so the returned collection then holds only
        /// the pages built before it.
        /// </summary>
        public SettingsCollection GetPages()
        {
            var pages = new SettingsCollection();

            try
            {
                foreach (var pageId in PageNames.Keys)
                {
                    pages.Add(BuildPage(pageId));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }

            return pages;
        }

        /// <summary>
        /// If one page throws, for example on a non-numeric number field, the error is logged,
        /// later pages are not saved, and true is still returned.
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
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }

            return true;
        }

        /// <summary>
        /// Logs and returns null for an ID it does not know. GetPages only passes PageNames keys,
        /// so its calls always hit one of the two cases.
        /// </summary>
        private Page BuildPage(string pageId)
        {
            Page page = null;

            switch (pageId)
            {
                case GeneralPageId:
                {
                    // The interval is shown as text in a number field; SavePage converts it back
                    // with Convert.ToInt32.
                    var pollInterval = new InputView(PollingIntervalId, "Polling Interval (in minutes)", _controller.PollInterval.ToString(), EInputType.Number);
                    page = PageFactory.CreateSettingsPage(GeneralPageId, PageNames[GeneralPageId])
                        .WithView(pollInterval)
                        .Page;
                }
                    break;
                case LoggingPageId:
                {
                    // Both select lists use the ELogType names in enum order, so a selection index
                    // here is also an index into the Enum.GetValues array read by SavePage.
                    var logLevels = Enum.GetNames(typeof(ELogType)).ToList();

                    var logLevel = new SelectListView(LogLevelId, "Log Level", logLevels);
                    // Selects the entry whose name matches the current level; FindIndex gives -1
                    // if none matches.
                    logLevel.Selection = logLevels.FindIndex(s => s == Logger.LogLevel.ToString());

                    var logToFile = new ToggleView(LogToFileEnabledId, "Log To File", Logger.LogToFileEnabled);
                    logToFile.ToggleType = EToggleType.Switch;

                    var fileLogLevel = new SelectListView(FileLogLevelId, "File Log Level", logLevels);
                    fileLogLevel.Selection = logLevels.FindIndex(s => s == Logger.FileLogLevel.ToString());

                    // The 1 to 100 range in the label is the range SavePage accepts; values
                    // outside it are ignored on save.
                    var maxFileSize = new InputView(MaxFileSizeId, "Max File Size  (1MB to 100MB)",
                        Logger.MaxFileSizeInMB.ToString(), EInputType.Number);

                    var maxArchiveFiles = new InputView(MaxArchiveFilesId, "Max Number of Archive Files  (1 to 10)",
                        Logger.MaxArchiveFiles.ToString(), EInputType.Number);

                    page = PageFactory.CreateSettingsPage(LoggingPageId, PageNames[LoggingPageId])
                        .WithView(logLevel)
                        .WithView(logToFile)
                        .WithView(fileLogLevel)
                        .WithView(maxFileSize)
                        .WithView(maxArchiveFiles)
                        .Page;
                }
                    break;

                default:
                    Logger.LogError("Unknown Page ID: {0}", pageId);
                    break;
            }

            return page;
        }

        public bool SavePage(Page page)
        {
            // A continue inside this switch moves on to the next view. A view of the wrong type or
            // with an out-of-range number is therefore skipped and leaves the current setting
            // unchanged.
            foreach (var view in page.Views)
            {
                switch (view.Id)
                {
                    case LogLevelId:

                        if (!(view is SelectListView logLevelView))
                        {
                            continue;
                        }

                        // Turns the list index back into an enum value. For example, selection 0
                        // yields the first ELogType value, which is the first name listed on the
                        // page.
                        Logger.LogLevel = (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(logLevelView.Selection);

                        break;

                    case LogToFileEnabledId:

                        if (!(view is ToggleView logToFileView))
                        {
                            continue;
                        }

                        Logger.LogToFileEnabled = logToFileView.IsEnabled;

                        break;

                    case FileLogLevelId:

                        if (!(view is SelectListView fileLogLevelView))
                        {
                            continue;
                        }

                        Logger.FileLogLevel = (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(fileLogLevelView.Selection);

                        break;

                    case MaxFileSizeId:

                        if (!(view is InputView maxFileSizeView))
                        {
                            continue;
                        }

                        // Convert.ToInt32 gives 0 for a null value, which the range check below
                        // rejects. Text that is not a number throws and ends the whole save.
                        int maxFileSize = Convert.ToInt32(maxFileSizeView.Value);

                        // For example, 150 fails this check and the current maximum file size
                        // stays.
                        if (maxFileSize < 1 || maxFileSize > 100)
                        {
                            continue;
                        }

                        Logger.MaxFileSizeInMB = maxFileSize;

                        break;

                    case MaxArchiveFilesId:

                        if (!(view is InputView maxArchiveFilesView))
                        {
                            continue;
                        }

                        int maxArchiveFiles = Convert.ToInt32(maxArchiveFilesView.Value);

                        if (maxArchiveFiles < 1 || maxArchiveFiles > 10)
                        {
                            continue;
                        }

                        Logger.MaxArchiveFiles = maxArchiveFiles;

                        break;

                    case PollingIntervalId:

                        if (!(view is InputView pollIntervalView))
                        {
                            continue;
                        }

                        // The interval is stored as converted, with no range check here.
                        _controller.PollInterval = Convert.ToInt32(pollIntervalView.Value);

                        break;

                    default:
                        // A view ID not handled above is logged and skipped, and the loop carries
                        // on with the remaining views.
                        Logger.LogError("Unknown View ID: {0}", view.Id);
                        break;
                }
            }

            return true;
        }
    }
}
