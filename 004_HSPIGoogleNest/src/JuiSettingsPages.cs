/*
 * Builds the General and Logging settings pages from the controller's and Logger's current values,
 * and writes the posted views back by their ids. Both log level lists are the ELogType names in
 * declaration order, and a list view's Selection is an index into them; GetPages and SavePage must
 * build the list the same way, or the indexes point at different levels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_GoogleNest
{
    /// <summary>
    /// The plugin's settings pages: the polling interval the controller keeps, and the logging
    /// settings kept by Logger.
    /// </summary>
    public class JuiSettingsPages
    {
        const string GeneralPageId = "settings-general";
        const string PollIntervalId = "settings-general.pollinterval";
        const string LoggingPageId = "settings-logging";
        const string LogLevelId = "settings-logging.loglevel";
        const string LogToFileEnabledId = "settings-logging.logtofileenabled";
        const string FileLogLevelId = "settings-logging.fileloglevel";
        const string MaxFileSizeId = "settings-logging.maxfilesize";
        const string MaxArchiveFilesId = "settings-logging.maxarchivefiles";
        /// <summary>
        /// The controller singleton is fetched once, when this object is built.
        /// </summary>
        private Controller _controller = Controller.GetInstance();

        public SettingsCollection GetPages()
        {
            SettingsCollection pages = new SettingsCollection();
            // If building a page throws, the error is logged and the pages added before the throw
            // are still returned.
            try
            {
                pages.Add(PageFactory.CreateSettingsPage(GeneralPageId, "General")
                    .WithView(new InputView(PollIntervalId, "Polling Interval (in minutes, 0 for no polling)", _controller.PollInterval.ToString(), EInputType.Number))
                    .Page);

                // A level not found among the names gives IndexOf -1, so no entry is shown as
                // selected.
                List<string> logLevels = Enum.GetNames(typeof(ELogType)).ToList();
                pages.Add(PageFactory.CreateSettingsPage(LoggingPageId, "Logging")
                    .WithView(new SelectListView(LogLevelId, "Log Level", logLevels) { Selection = logLevels.IndexOf(Logger.LogLevel.ToString()) })
                    .WithView(new ToggleView(LogToFileEnabledId, "Log To File", Logger.LogToFileEnabled) { ToggleType = EToggleType.Switch })
                    .WithView(new SelectListView(FileLogLevelId, "File Log Level", logLevels) { Selection = logLevels.IndexOf(Logger.FileLogLevel.ToString()) })
                    .WithView(new InputView(MaxFileSizeId, "Max File Size  (1MB to 100MB)", Logger.MaxFileSizeInMB.ToString(), EInputType.Number))
                    .WithView(new InputView(MaxArchiveFilesId, "Max Number of Archive Files  (1 to 10)", Logger.MaxArchiveFiles.ToString(), EInputType.Number))
                    .Page);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.ToString());
            }
            return pages;
        }

        /// <summary>
        /// Saves the changed views; numbers out of their range are ignored, and an unknown view
        /// throws.
        /// </summary>
        public bool SavePage(Page page)
        {
            List<string> logLevels = Enum.GetNames(typeof(ELogType)).ToList();
            foreach (AbstractView view in page.Views)
            {
                switch (view.Id)
                {
                    case PollIntervalId:
                        // No range check is made here, unlike the two log file limits;
                        // Convert.ToInt32 throws on text that is not a whole number.
                        _controller.PollInterval = Convert.ToInt32(((InputView)view).Value);
                        break;
                    case LogLevelId:
                        // The index is turned back into a name and parsed; an index outside the
                        // list throws ArgumentOutOfRangeException.
                        Logger.LogLevel = (ELogType)Enum.Parse(typeof(ELogType), logLevels[((SelectListView)view).Selection]);
                        break;
                    case LogToFileEnabledId:
                        Logger.LogToFileEnabled = ((ToggleView)view).IsEnabled;
                        break;
                    case FileLogLevelId:
                        Logger.FileLogLevel = (ELogType)Enum.Parse(typeof(ELogType), logLevels[((SelectListView)view).Selection]);
                        break;
                    case MaxFileSizeId:
                        int maxFileSize = Convert.ToInt32(((InputView)view).Value);
                        // Out of range values are dropped silently: for example 40 archive files
                        // keeps the previous count and no error is raised.
                        if (maxFileSize >= 1 && maxFileSize <= 100)
                            Logger.MaxFileSizeInMB = maxFileSize;
                        break;
                    case MaxArchiveFilesId:
                        int maxArchiveFiles = Convert.ToInt32(((InputView)view).Value);
                        if (maxArchiveFiles >= 1 && maxArchiveFiles <= 10)
                            Logger.MaxArchiveFiles = maxArchiveFiles;
                        break;
                    default:
                        // Views handled before the unknown one in this loop stay saved.
                        throw new KeyNotFoundException(string.Format("Unknown View ID: {0}", view.Id));
                }
            }
            // true is returned whenever no view threw.
            return true;
        }
    }
}
