/*
 * An NLog target registered as "HS" that renders each event with its layout and writes it to the
 * HomeSeer log under the SmartThings source.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Logging;
using NLog;
using NLog.Targets;

namespace HSPI_SmartThings {
    [Target("HS")]
    class HSTarget : TargetWithLayout {
        static IHsController _hs = null;

        public HSTarget() {
            _hs = Controller.GetInstance().HS;
        }

        protected override void Write(LogEventInfo logEvent) {
            string logMessage = this.Layout.Render(logEvent);

            // _hs is captured when the target is built, so if the controller had no HS yet, events
            // are dropped.
            if (_hs != null) {
                _hs.WriteLog(logEvent.Level.ToELogType(), logMessage, "SmartThings", "");
            }
        }
    }
}
