/*
 * NLog target registered as "HS" that renders each event and writes it to the HomeSeer log under
 * the plug-in id, with levels converted by ToELogType.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Logging;
using NLog;
using NLog.Targets;

namespace HSPI_HSMyQ
{
    [Target("HS")]
    internal class HSTarget : TargetWithLayout
    {
        private static IHsController _hs;
        public HSTarget() : base() {
            // Taken once, at construction; if HS is not yet set, messages are dropped.
            _hs = HSPI_HSMyQ.Controller.GetInstance().HS;
        }

        protected override void Write(LogEventInfo logEvent)
        {
            string logMessage = this.Layout.Render(logEvent);

            if (_hs != null)
            {
                _hs.WriteLog(logEvent.Level.ToELogType(), logMessage, Controller.PLUGIN_ID, "");
            }
        }
    }
}
