/*
 * Builds the plugin's HomeSeer settings pages from the current Logger configuration and writes
 * edited values back to it. PageNames maps each page ID to its title; GetPages builds one page per
 * entry through BuildPage, and SavePages hands each returned page to SavePage, which dispatches on
 * each view ID. View IDs are the page ID plus a suffix, so BuildPage and SavePage must use the
 * same constants for a setting to round-trip. Exceptions in either direction are logged rather
 * than passed to the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Views;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_HarmonyHub
{
    public class JuiSettingsPages
    {
        const string LoggingPageId = "settings-logging";
        const string LogLevelId = "settings-logging.loglevel";
        const string LogToFileEnabledId = "settings-logging.logtofileenabled";
        const string FileLogLevelId = "settings-logging.fileloglevel";
        const string MaxFileSizeId = "settings-logging.maxfilesize";
        const string MaxArchiveFilesId = "settings-logging.maxarchivefiles";
        /// <summary>
        /// Page ID to display title; an entry here also needs a matching case in BuildPage,
        /// otherwise BuildPage logs an error and returns null for it.
        /// </summary>
        public Dictionary<string, string> PageNames { get; protected set; }
        private Controller _controller = Controller.GetInstance();

        public JuiSettingsPages()
        {
            PageNames = new Dictionary<string, string>();
            PageNames.Add(LoggingPageId, "Logging");
        }

        public SettingsCollection GetPages()
        {
            SettingsCollection pages = new SettingsCollection();
            // An exception while building one page ends the loop, so the returned collection holds
            // only the pages built before it.
            try
            {
                foreach (string id in PageNames.Keys)
                {
                    pages.Add(BuildPage(id));
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            return pages;
        }

        public bool SavePages(SettingsCollection pages)
        {
            try
            {
                // save each page
                foreach (Page page in pages)
                {
                    SavePage(page);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }

            // Returns true even when saving threw; the failure only reaches the log.
            return true;
        }

        private Page BuildPage(string pageId)
        {
            Page page = null;

            switch (pageId)
            {
                case LoggingPageId:
                    {
                        // get logging config
                        List<string> logLevels = Enum.GetNames(typeof(ELogType)).ToList();
                        // build the log level list
                        SelectListView logLevelList = new SelectListView(LogLevelId, "Log Level", logLevels);
                        // Selection is the index of the current level's name in the enum's name
                        // list; SavePage turns that index back into a value because Enum.GetNames
                        // and Enum.GetValues list members in the same order.
                        logLevelList.Selection = logLevels.FindIndex(s => s == Logger.LogLevel.ToString());
                        // check if logging to file is enabled
                        ToggleView logToFileEnabled = new ToggleView(LogToFileEnabledId, "Log To File", Logger.LogToFileEnabled);
                        logToFileEnabled.ToggleType = EToggleType.Switch;
                        // build the file log level list
                        SelectListView fileLogLevelList = new SelectListView(FileLogLevelId, "File Log Level", logLevels);
                        fileLogLevelList.Selection = logLevels.FindIndex(s => s == Logger.FileLogLevel.ToString());
                        // max file size 
                        InputView maxFileSize = new InputView(MaxFileSizeId, "Max File Size  (1MB to 100MB)", Logger.MaxFileSizeInMB.ToString(), EInputType.Number);
                        // max archive files
                        InputView maxArchiveFiles = new InputView(MaxArchiveFilesId, "Max Number of Archive Files  (1 to 10)", Logger.MaxArchiveFiles.ToString(), EInputType.Number);
                        // build the page from the views
                        page = PageFactory.CreateSettingsPage(LoggingPageId, PageNames[LoggingPageId])
                            .WithView(logLevelList)
                            .WithView(logToFileEnabled)
                            .WithView(fileLogLevelList)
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

        /// <summary>
        /// Each view is matched by ID to one Logger setting, and values outside the ranges shown on
        /// the page are dropped without notice. An unknown view ID throws KeyNotFoundException,
        /// which SavePages catches, so the remaining views and pages are not saved.
        /// </summary>
        public bool SavePage(Page page)
        {
            // save the modified values
            foreach (AbstractView view in page.Views)
            {
                switch (view.Id)
                {
                    // The selected index picks the member at the same position in Enum.GetValues
                    // that its name had in the list built by BuildPage.
                    case LogLevelId:
                        // The type check guards the cast; a view with this ID but another type is
                        // skipped.
                        if (view is SelectListView)
                        {
                            // get the list of log levels
                            var s = (int[])Enum.GetValues(typeof(ELogType));
                            // save the config value
                            Logger.LogLevel = (ELogType) s[((SelectListView)view).Selection];
                            
                        }
                        break;
                    case LogToFileEnabledId:
                        if (view is ToggleView)
                        {
                            Logger.LogToFileEnabled = ((ToggleView)view).IsEnabled;
                        }
                        break;
                    case FileLogLevelId:
                        if (view is SelectListView)
                        {
                            // get the list of log levels
                            var s = (int[])Enum.GetValues(typeof(ELogType));
                            // save the config value
                            Logger.FileLogLevel = (ELogType)s[((SelectListView)view).Selection];

                        }
                        break;
                    case MaxFileSizeId:
                        if (view is InputView)
                        {
                            // Convert.ToInt32 returns 0 for a null value, which fails the range
                            // check and leaves the setting unchanged; non-numeric text throws
                            // FormatException, caught in SavePages. E.g. 250 is ignored, 50 is
                            // stored.
                            int maxFileSize = Convert.ToInt32(((InputView)view).Value);
                            if (maxFileSize >= 1 && maxFileSize <= 100)
                                Logger.MaxFileSizeInMB = maxFileSize;
                        }
                        break;
                    case MaxArchiveFilesId:
                        if (view is InputView)
                        {
                            int maxArchiveFiles = Convert.ToInt32(((InputView)view).Value);
                            // Same rule with the range 1 to 10: 0 or 11 leaves the archive count
                            // as it was.
                            if (maxArchiveFiles >= 1 && maxArchiveFiles <= 10)
                                Logger.MaxArchiveFiles = maxArchiveFiles;
                        }
                        break;
                    default:
                        throw new KeyNotFoundException(string.Format("Unknown View ID: {0}", view.Id));
                }
            }

            return true;
        }
    }
}
