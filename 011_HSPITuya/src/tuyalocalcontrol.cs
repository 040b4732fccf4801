/*
 * Connects NLog to HomeSeer's log. The extension methods translate between HomeSeer's ELogType and
 * NLog levels. HSTarget is an NLog target: it renders each event with its layout and passes it,
 * with the translated level, to the HomeSeer controller under the name "Tuya". A message-only
 * exception type is declared as well.
 */
using System;
using NLog;
using NLog.Config;
using NLog.Targets;
using HomeSeer.PluginSdk.Logging;

namespace HSPI_Tuya
{
    internal class TuyaLocalControlException : Exception
    {
        public TuyaLocalControlException(string message)
            : base(message)
        { }
    }

    internal static class LogLevelExtension
    {
        /// <summary>
        /// Warning maps to NLog's Warn; any other ELogType value falls back to Info.
        /// </summary>
        public static NLog.LogLevel ToNLogLevel(this HomeSeer.PluginSdk.Logging.ELogType level)
        {
            switch(level)
            {
                case ELogType.Trace:
                    return NLog.LogLevel.Trace;
                case ELogType.Debug:
                    return NLog.LogLevel.Debug;
                case ELogType.Info:
                    return NLog.LogLevel.Info;
                case ELogType.Warning:
                    return NLog.LogLevel.Warn;
                case ELogType.Error:
                    return NLog.LogLevel.Error;
                default:
                    return NLog.LogLevel.Info;
            }
        }

        /// <summary>
        /// Fatal and Off have no case here, so they come back as Info.
        /// </summary>
        public static HomeSeer.PluginSdk.Logging.ELogType ToELogType(this NLog.LogLevel level)
        {
            if (level == NLog.LogLevel.Trace)
                return ELogType.Trace;
            else if (level == NLog.LogLevel.Debug)
                return ELogType.Debug;
            else if (level == NLog.LogLevel.Info)
                return ELogType.Info;
            else if (level == NLog.LogLevel.Warn)
                return ELogType.Warning;
            else if (level == NLog.LogLevel.Error)
                return ELogType.Error;
            return ELogType.Info;
        }
    }

    /// <summary>
    /// The attribute registers this target for NLog configuration under the type name HS.
    /// </summary>
    [Target("HS")]
    internal class HSTarget : TargetWithLayout
    {
        /// <summary>
        /// Static, so every HSTarget shares one host reference, and each new instance overwrites it
        /// with the controller's current HS.
        /// </summary>
        static HomeSeer.PluginSdk.IHsController _hs;
        public HSTarget()
        {
            _hs = Controller.GetInstance().HS;
        }

        protected override void Write(LogEventInfo logEvent)
        {
            string logMessage = this.Layout.Render(logEvent);
            // With no host set, the event is dropped, not written.
            if (_hs != null)
            {
                _hs.WriteLog(logEvent.Level.ToELogType(), logMessage, "Tuya", "");
            }
        }
    }
}
