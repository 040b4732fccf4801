/*
 * Builds the plugin's Logging settings page from the current Logger values and writes edited pages
 * back to Logger. GetPages builds one page per PageNames entry through BuildPage. SavePages passes
 * each page to SavePage, which matches every view by id and writes its parsed value to the
 * matching Logger property. View ids carry the page id as a prefix, and BuildPage and SavePage
 * share the same constants, so a value shown on the page round-trips to the same setting.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Logging;
using STApi;

namespace HSPI_SmartThings {
    public class JuiSettingsPages {

        const string LoggingPageId = "settings-logging";
        const string LogLevelId = LoggingPageId + ".loglevel";
        const string LogToFileEnabledId = LoggingPageId + ".logtofileenabled";
        const string FileLogLevelId = LoggingPageId + ".fileloglevel";
        const string MaxFileSizeId = LoggingPageId + ".maxfilesize";
        const string MaxArchiveFilesId = LoggingPageId + ".maxarchivefiles";

        /// <summary>
        /// Maps page id to display name; its keys decide which pages GetPages builds.
        /// </summary>
        public Dictionary<string, string> PageNames { get; protected set; }

        Controller _controller = Controller.GetInstance();

        public JuiSettingsPages() {
            PageNames = new Dictionary<string, string>();
            PageNames.Add(LoggingPageId, "Logging");
        }

        public SettingsCollection GetPages() {
            var pages = new SettingsCollection();

            // An exception while building ends the loop and is logged, so the returned collection
            // holds only the pages built before it.
            try {
                foreach (var pageId in PageNames.Keys) {
                    pages.Add(BuildPage(pageId));
                }
            }
            catch (Exception e) {
                Logger.LogError(e.ToString());
            }
            return pages;
        }

        /// <summary>
        /// Always returns true: a failing view, such as an unknown id or non-numeric input, is
        /// logged and the remaining views and pages are skipped, while values applied before it
        /// stay applied.
        /// </summary>
        public bool SavePages(SettingsCollection pages) {
            try {
                foreach (var page in pages) {
                    SavePage(page);
                }
            }
            catch (Exception e) {
                Logger.LogError(e.ToString());
            }
            return true;
        }

        Page BuildPage(string pageId) {
            Page pg = null;

            // Any other page id is logged and yields null.
            if (pageId == LoggingPageId) {
                // The options are the ELogType names; FindIndex gives -1 when the current level's
                // name is not among them.
                var logLevels = Enum.GetNames(typeof(ELogType)).ToList();
                var logLevel = new SelectListView(id: LogLevelId, name: "Log Level",
                    options: logLevels, selectListType: ESelectListType.DropDown) {
                    Selection = logLevels.FindIndex(s => s == Logger.LogLevel.ToString())
                };
                var logToFileEnabled = new ToggleView(id: LogToFileEnabledId, name: "Log To File", currentValue: Logger.LogToFileEnabled) {
                    ToggleType = EToggleType.Switch
                };
                var fileLogLevel = new SelectListView(id: FileLogLevelId, name: "File Log Level",
                    options: logLevels, selectListType: ESelectListType.DropDown) {
                    Selection = logLevels.FindIndex(s => s == Logger.FileLogLevel.ToString())
                };
                var maxFileSize = new InputView(MaxFileSizeId, "Max File Size  (1MB to 100MB)", Logger.MaxFileSizeInMB.ToString(), EInputType.Number);
                var maxArchiveFiles = new InputView(MaxArchiveFilesId, "Max Number of Archive Files  (1 to 10)", Logger.MaxArchiveFiles.ToString(), EInputType.Number);
                pg = PageFactory.CreateSettingsPage(id: LoggingPageId, name: PageNames[LoggingPageId])
                    .WithView(logLevel)
                    .WithView(logToFileEnabled)
                    .WithView(fileLogLevel)
                    .WithView(maxFileSize)
                    .WithView(maxArchiveFiles)
                    .Page;
            }
            else
                Logger.LogError("Unknown Page ID: {0}", pageId);
            return pg;
        }

        public bool SavePage(Page page) {
            foreach (var view in page.Views) {
                switch (view.Id) {
                    case LogLevelId:
                        var logLevel = view as SelectListView;
                        // A view of the wrong type is skipped without changing that setting.
                        if (logLevel == null)
                            continue;
                        // The selected index maps back to a level because Enum.GetValues lists
                        // members in the same order as the Enum.GetNames used for the options;
                        // selecting the index of "Warn" yields ELogType.Warn.
                        Logger.LogLevel = (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(logLevel.Selection);
                        break;
                    case LogToFileEnabledId:
                        var logToFileEnabled = view as ToggleView;
                        if (logToFileEnabled == null)
                            continue;
                        Logger.LogToFileEnabled = logToFileEnabled.IsEnabled;
                        break;
                    case FileLogLevelId:
                        var fileLogLevel = view as SelectListView;
                        if (fileLogLevel == null)
                            continue;
                        Logger.FileLogLevel = (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(fileLogLevel.Selection);
                        break;
                    case MaxFileSizeId:
                        var maxFileSizeInMB = view as InputView;
                        if (maxFileSizeInMB == null)
                            continue;
                        // Convert.ToInt32 throws on non-numeric text, which ends the save in
                        // SavePages; only 1 to 100 is applied, so "0" or "250" leaves the size
                        // unchanged.
                        var fileSize = Convert.ToInt32(maxFileSizeInMB.Value);
                        if (fileSize < 1 || fileSize > 100)
                            continue;
                        Logger.MaxFileSizeInMB = fileSize;
                        break;
                    case MaxArchiveFilesId:
                        var maxArchiveFiles = view as InputView;
                        if (maxArchiveFiles == null)
                            continue;
                        // Only 1 to 10 is applied; "12" leaves the archive count unchanged.
                        var numFiles = Convert.ToInt32(maxArchiveFiles.Value);
                        if (numFiles < 1 || numFiles > 10)
                            continue;
                        Logger.MaxArchiveFiles = numFiles;
                        break;
                    default:
                        // An unrecognised view id throws, so the save stops at that view.
                        throw new KeyNotFoundException(string.Format("Unknown View ID: {0}", view.Id));
                }
            }
            return true;
        }
    }
}
