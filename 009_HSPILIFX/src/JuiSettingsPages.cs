/*
 * Builds the single Logging settings page from the current Logger values and writes submitted
 * changes back to Logger. GetPages builds one page for each entry in PageNames. SavePage matches
 * each view by its id, converts the value and applies it. Numeric fields outside their allowed
 * range are ignored, and an unknown view id throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_LIFX
{
    public class JuiSettingsPages
    {
        private const string LoggingPageId = "settings-logging";
        private const string LogLevelId = "settings-logging.loglevel";
        private const string LogToFileEnabledId = "settings-logging.logtofileenabled";
        private const string FileLogLevelId = "settings-logging.fileloglevel";
        private const string MaxFileSizeId = "settings-logging.maxfilesize";
        private const string MaxArchiveFilesId = "settings-logging.maxarchivefiles";

        /// <summary>
        /// Maps a page id to its title. GetPages builds pages in this dictionary's key order, and
        /// BuildPage reads the title from here.
        /// </summary>
        public Dictionary<string, string> PageNames { get; protected set; }
        private Controller _controller = Controller.GetInstance();

        public JuiSettingsPages()
        {
            PageNames = new Dictionary<string, string>();
            PageNames.Add(LoggingPageId, "Logging");
        }

        /// <summary>
        /// Exceptions from BuildPage are logged, and the pages built so far are returned.
        /// </summary>
        public SettingsCollection GetPages()
        {
            SettingsCollection pages = new SettingsCollection();

            try
            {
                foreach (var pageId in PageNames.Keys)
                {
                    pages.Add(BuildPage(pageId));
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e.ToString());
            }

            return pages;
        }

        /// <summary>
        /// Calls SavePage for each page in turn. An exception stops the remaining pages, is logged,
        /// and the method still returns true.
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
            catch (Exception e)
            {
                Logger.LogError(e.ToString());
            }

            return true;
        }

        /// <summary>
        /// Returns null after logging for any id other than the logging page.
        /// </summary>
        private Page BuildPage(string pageId)
        {
            Page page = null;
            if (pageId == LoggingPageId)
            {
                // The same enum-name list feeds both select lists. The selected index is the
                // position of Logger's current level name, or -1 if no name matches.
                List<string> options = Enum.GetNames(typeof(ELogType)).ToList();

                SelectListView logLevel = new SelectListView(
                    id: LogLevelId,
                    label: "Log Level",
                    options: options
                )
                {
                    Selection = options.FindIndex(s => s == Logger.LogLevel.ToString())
                };

                ToggleView logToFileEnabled = new ToggleView(
                    id: LogToFileEnabledId,
                    label: "Log To File",
                    value: Logger.LogToFileEnabled
                )
                {
                    ToggleType = EToggleType.Switch
                };

                SelectListView fileLogLevel = new SelectListView(
                    id: FileLogLevelId,
                    label: "File Log Level",
                    options: options
                )
                {
                    Selection = options.FindIndex(s => s == Logger.FileLogLevel.ToString())
                };

                // The value is shown as text. SavePage converts it back and applies the 1 to 100
                // range.
                InputView maxFileSize = new InputView(
                    id: MaxFileSizeId,
                    label: "Max File Size  (1MB to 100MB)",
                    value: Logger.MaxFileSizeInMB.ToString(),
                    type: EInputType.Number
                );

                InputView maxArchiveFiles = new InputView(
                    id: MaxArchiveFilesId,
                    label: "Max Number of Archive Files  (1 to 10)",
                    value: Logger.MaxArchiveFiles.ToString(),
                    type: EInputType.Number
                );

                page = PageFactory.CreateSettingsPage(LoggingPageId, PageNames[LoggingPageId])
                    .WithView(logLevel)
                    .WithView(logToFileEnabled)
                    .WithView(fileLogLevel)
                    .WithView(maxFileSize)
                    .WithView(maxArchiveFiles).Page;
            }
            else
            {
                Logger.LogError("Unknown Page ID: {0}", pageId);
            }

            return page;
        }

        /// <summary>
        /// Views are applied one by one, so a view that throws leaves the views before it already
        /// saved. A non-numeric size or archive count makes Convert.ToInt32 throw out of this
        /// method.
        /// </summary>
        public bool SavePage(Page page)
        {
            foreach (var view in page.Views)
            {
                switch (view.Id)
                {
                    case LogLevelId:
                        if (view is SelectListView selectList)
                        {
                            // Turns the list index back into a level through Enum.GetValues. This
                            // matches BuildPage because GetNames and GetValues list members in the
                            // same value order.
                            Logger.LogLevel = (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(selectList.Selection);
                        }

                        break;
                    case LogToFileEnabledId:
                        if (view is ToggleView toggle)
                        {
                            Logger.LogToFileEnabled = toggle.IsEnabled;
                        }

                        break;
                    case FileLogLevelId:
                        if (view is SelectListView selectList2)
                        {
                            Logger.FileLogLevel =
                                (ELogType)Enum.GetValues(typeof(ELogType)).GetValue(selectList2.Selection);
                        }

                        break;
                    case MaxFileSizeId:
                        if (view is InputView maxFileSize)
                        {
                            var fileSize = Convert.ToInt32(maxFileSize.Value);
                            // Values outside the range are dropped without error. For example, 150
                            // leaves MaxFileSizeInMB at its previous value.
                            if (fileSize >= 1 && fileSize <= 100)
                            {
                                Logger.MaxFileSizeInMB = fileSize;
                            }
                        }
                        break;
                    case MaxArchiveFilesId:
                        if (view is InputView maxFiles)
                        {
                            var archiveFiles = Convert.ToInt32(maxFiles.Value);
                            // Only 1 to 10 is accepted. For example, 0 or 12 keeps the previous
                            // MaxArchiveFiles.
                            if (archiveFiles >= 1 && archiveFiles <= 10)
                            {
                                Logger.MaxArchiveFiles = archiveFiles;
                            }
                        }

                        break;
                    default:
                        // Any view id not listed above stops the save with a KeyNotFoundException.
                        throw new KeyNotFoundException($"Unknown View ID: {view.Id}");
                }
            }

            return true;
        }

    }
}
