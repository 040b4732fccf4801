using HomeSeer.PluginSdk;
using NLog;
using NLog.Targets;

namespace HSPI_HarmonyHub
{
    /// <summary>
    /// Registered under the name "HS" so NLog configuration can route output to the HomeSeer log.
    /// </summary>
    [Target("HS")]
    internal class HSTarget : TargetWithLayout
    {
        /// <summary>
        /// Static, so each new target instance overwrites the controller reference shared by all of
        /// them.
        /// </summary>
        static IHsController _hs;

        public HSTarget()
        {
            _hs = Controller.GetInstance().HS;
        }

        // write a log event 
        protected override void Write(LogEventInfo logEvent)
        {
            string logMessage = this.Layout.Render(logEvent); // format the log message 
            // log the message to HomeSeer 
            if (_hs != null) _hs.WriteLog(logEvent.Level.ToELogType(), logMessage, "HarmonyHub", "");
        }
    }
}
