/*
 * Converts between HomeSeer and NLog log levels and provides an NLog target that forwards rendered
 * messages to the HomeSeer log under the plugin id. Both mappings fall back to Info for any level
 * they do not list.
 */
using HomeSeer.PluginSdk.Logging;
using NLog;
using NLog.Config;
using NLog.Targets;
using NLog.Targets.Wrappers;

namespace HSPI_LIFX
{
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
        /// NLog levels with no HomeSeer counterpart, such as Fatal or Off, come back as Info.
        /// </summary>
        public static ELogType ToELogType(this LogLevel level)
        {
            if (level == LogLevel.Trace)
            {
                return ELogType.Trace;
            }

            if (level == LogLevel.Debug)
            {
                return ELogType.Debug;
            }

            if (level == LogLevel.Info)
            {
                return ELogType.Info;
            }

            if (level == LogLevel.Warn)
            {
                return ELogType.Warning;
            }

            if (level == LogLevel.Error)
            {
                return ELogType.Error;
            }

            return ELogType.Info;
        }
    }

    [Target("HS")]
    internal sealed class HSTarget : TargetWithLayout
    {
        /// <summary>
        /// Static, so all HSTarget instances share it, and each new instance overwrites it with the
        /// controller's current HS.
        /// </summary>
        private static HomeSeer.PluginSdk.IHsController _hs = null;

        public HSTarget()
        {
            // Captured once at construction. If the controller's HS is still null at that point,
            // this target drops every message.
            _hs = Controller.GetInstance().HS;
        }

        // this target will send output to HS Log Files
        protected override void Write(LogEventInfo logEvent)
        {
            string logMessage = this.Layout.Render(logEvent);

            if (_hs != null)
            {
                _hs.WriteLog(logEvent.Level.ToELogType(), logMessage, Controller.PLUGIN_ID);
            }
        }
    }
}
