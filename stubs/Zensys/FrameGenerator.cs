// Stand-in for the Z-Wave library's frame builders: each returns the command class id, the
// command id and the parameters, laid out as the public Z-Wave specification gives the command.
using System.Collections.Generic;

namespace Zensys.ZWave
{
    public static class FrameGenerator
    {
        static byte[] F(byte cc, byte cmd, params byte[] p)
        {
            var l = new List<byte> { cc, cmd };
            l.AddRange(p);
            return l.ToArray();
        }

        static byte[] F(byte cc, byte cmd, byte[] head, byte[] tail)
        {
            var l = new List<byte>(F(cc, cmd, head));
            if (tail != null) l.AddRange(tail);
            return l.ToArray();
        }

        public static byte[] Zw_BasicSetFrame(byte value) => F(0x20, 0x01, value);
        public static byte[] Zw_BasicGetFrame() => F(0x20, 0x02);
        public static byte[] Zw_BasicReportFrame(byte value) => F(0x20, 0x03, value);
        public static byte[] Zw_SwitchBinarySetFrame(byte value) => F(0x25, 0x01, value);
        public static byte[] Zw_SwitchBinaryGetFrame() => F(0x25, 0x02);
        public static byte[] Zw_SwitchMultilevelGetFrame() => F(0x26, 0x02);
        public static byte[] Zw_SwitchAllSetFrame(byte mode) => F(0x27, 0x01, mode);
        public static byte[] Zw_SwitchAllGetFrame() => F(0x27, 0x02);
        public static byte[] Zw_SwitchAllOnFrame() => F(0x27, 0x04);
        public static byte[] Zw_SwitchAllOffFrame() => F(0x27, 0x05);
        public static byte[] Zw_SceneActivationSetFrame(byte sceneId, byte dimmingDuration) => F(0x2B, 0x01, sceneId, dimmingDuration);
        public static byte[] Zw_SceneActuatorConfGetFrame(byte sceneId) => F(0x2C, 0x02, sceneId);
        public static byte[] Zw_SceneActuatorConfReportFrame(byte sceneId, byte level, byte dimmingDuration) => F(0x2C, 0x03, sceneId, level, dimmingDuration);
        public static byte[] Zw_SensorBinaryGetFrame() => F(0x30, 0x02);
        public static byte[] Zw_SensorBinaryReportFrame(byte value) => F(0x30, 0x03, value);
        public static byte[] Zw_MeterGetFrame() => F(0x32, 0x01);
        public static byte[] Zw_MeterPulseGetFrame() => F(0x35, 0x04);
        public static byte[] Zw_ThermostatModeSetFrame(byte mode) => F(0x40, 0x01, mode);
        public static byte[] Zw_ThermostatModeGetFrame() => F(0x40, 0x02);
        public static byte[] Zw_ThermostatModeSupportedGetFrame() => F(0x40, 0x04);
        public static byte[] Zw_ThermostatOperatingStateGetFrame() => F(0x42, 0x02);
        public static byte[] Zw_ThermostatSetpointSetFrame(byte type, byte precisionScaleSize, byte[] value) => F(0x43, 0x01, new[] { type, precisionScaleSize }, value);
        public static byte[] Zw_ThermostatSetpointGetFrame(byte type) => F(0x43, 0x02, type);
        public static byte[] Zw_ThermostatSetpointSupportedGetFrame() => F(0x43, 0x04);
        public static byte[] Zw_ThermostatFanModeSetFrame(byte mode) => F(0x44, 0x01, mode);
        public static byte[] Zw_ThermostatFanModeGetFrame() => F(0x44, 0x02);
        public static byte[] Zw_ThermostatFanModeSupportedGetFrame() => F(0x44, 0x04);
        public static byte[] Zw_ThermostatFanStateGetFrame() => F(0x45, 0x02);
        public static byte[] Zw_ScheduleOverrideSetFrame(byte overrideType, byte overrideState) => F(0x46, 0x06, overrideType, overrideState);
        public static byte[] Zw_ScheduleOverrideGetFrame() => F(0x46, 0x07);
        public static byte[] Zw_ThermostatSetbackSetFrame(byte setbackType, byte setbackState) => F(0x47, 0x01, setbackType, setbackState);
        public static byte[] Zw_ThermostatSetbackGetFrame() => F(0x47, 0x02);
        public static byte[] Zw_BasicWindowCoveringStartLevelChangeFrame(byte direction) => F(0x50, 0x01, direction);
        public static byte[] Zw_MultiInstanceGetFrame(byte commandClass) => F(0x60, 0x04, commandClass);
        public static byte[] Zw_DoorLockOperationSetFrame(byte mode) => F(0x62, 0x01, mode);
        public static byte[] Zw_DoorLockOperationGetFrame() => F(0x62, 0x02);
        public static byte[] Zw_DoorLockOperationReportFrame(byte mode, byte handlesMode, byte condition, byte timeoutMinutes, byte timeoutSeconds) => F(0x62, 0x03, mode, handlesMode, condition, timeoutMinutes, timeoutSeconds);
        public static byte[] Zw_UserCodeSetFrame(byte userId, byte status, byte[] userCode) => F(0x63, 0x01, new[] { userId, status }, userCode);
        public static byte[] Zw_UserCodeGetFrame(byte userId) => F(0x63, 0x02, userId);
        public static byte[] Zw_UsersNumberGetFrame() => F(0x63, 0x04);
        public static byte[] Zw_IrrigationSystemStatusGetFrame() => F(0x6B, 0x03);
        public static byte[] Zw_IrrigationValveInfoGetFrame(byte master, byte valveId) => F(0x6B, 0x0B, master, valveId);
        public static byte[] Zw_IrrigationValveRunFrame(byte master, byte valveId, byte durationHigh, byte durationLow) => F(0x6B, 0x11, master, valveId, durationHigh, durationLow);
        public static byte[] Zw_ConfigurationSetFrame(byte parameter, byte size, byte[] value) => F(0x70, 0x04, new[] { parameter, size }, value);
        public static byte[] Zw_ConfigurationGetFrame(byte parameter) => F(0x70, 0x05, parameter);
        public static byte[] Zw_ManufacturerSpecificGetFrame() => F(0x72, 0x04);
        public static byte[] Zw_ProtectionSetFrame(byte state) => F(0x75, 0x01, state);
        public static byte[] Zw_LockSetFrame(byte state) => F(0x76, 0x01, state);
        public static byte[] Zw_LockGetFrame() => F(0x76, 0x02);
        public static byte[] Zw_NodeNamingNodeNameSetFrame(byte charPresentation, byte[] name) => F(0x77, 0x01, new[] { charPresentation }, name);
        public static byte[] Zw_NodeNamingNodeNameGetFrame() => F(0x77, 0x02);
        public static byte[] Zw_NodeNamingNodeLocationSetFrame(byte charPresentation, byte[] location) => F(0x77, 0x04, new[] { charPresentation }, location);
        public static byte[] Zw_NodeNamingNodeLocationGetFrame() => F(0x77, 0x05);
        public static byte[] Zw_FirmwareMdGetFrame() => F(0x7A, 0x01);
        public static byte[] Zw_BatteryGetFrame() => F(0x80, 0x02);
        public static byte[] Zw_WakeUpIntervalGetFrame() => F(0x84, 0x05);
        public static byte[] Zw_WakeUpNoMoreInformationFrame() => F(0x84, 0x08);
        public static byte[] Zw_AssociationSetFrame(byte group, byte[] nodes) => F(0x85, 0x01, new[] { group }, nodes);
        public static byte[] Zw_AssociationGetFrame(byte group) => F(0x85, 0x02, group);
        public static byte[] Zw_AssociationGroupNameGetFrame(byte group) => F(0x59, 0x01, group);
        public static byte[] Zw_IndicatorSetFrame(byte value) => F(0x87, 0x01, value);
        public static byte[] Zw_IndicatorGetFrame() => F(0x87, 0x02);
        public static byte[] Zw_ScreenMdGetFrame(byte numberOfReports, byte nodeId) => F(0x92, 0x01, numberOfReports, nodeId);
        public static byte[] Zw_SecurityCommandsSupportedGetFrame() => F(0x98, 0x02);
        public static byte[] Zw_SecuritySchemeReportFrame(byte scheme) => F(0x98, 0x05, scheme);
        public static byte[] Zw_NetworkKeySetFrame(byte[] key) => F(0x98, 0x06, new byte[0], key);
        public static byte[] Zw_NetworkKeyVerifyFrame() => F(0x98, 0x07);
        public static byte[] Zw_SecuritySchemeInheritFrame(byte scheme) => F(0x98, 0x08, scheme);
        public static byte[] Zw_SecurityNonceGetFrame() => F(0x98, 0x40);
        public static byte[] Zw_SecurityNonceReportFrame(byte[] nonce) => F(0x98, 0x80, new byte[0], nonce);
        public static byte[] Zw_SensorAlarmGetFrame(byte sensorType) => F(0x9C, 0x01, sensorType);
        public static byte[] Zw_SensorAlarmSupportedGetFrame() => F(0x9C, 0x03);
        /// <summary>A sensor alarm set with its silence duration and the mask bytes.</summary>
        public static byte[] Zw_SensorAlarmSetFrame(byte mode, byte durationHigh, byte durationLow, byte maskLength, byte[] mask) => F(0x9C, 0x05, new[] { mode, durationHigh, durationLow, maskLength }, mask);
    }
}
