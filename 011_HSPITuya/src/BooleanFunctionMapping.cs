/*
 * Maps a Tuya on/off code to HomeSeer values. A control value of exactly 1 is sent as true and any
 * other value as false, and a reported status comes back as 1 for true and 0 for false.
 * latestStatus is not consulted in either direction.
 */
using System;
using System.Collections.Generic;
using TuyaApi;

namespace HSPI_Tuya
{
    class BooleanFunctionMapping : BaseFunctionMapping
    {
        public BooleanFunctionMapping(string code)
            : base(code)
        {

        }

        public override DeviceCommands GetCommands(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus)
        {
            DeviceCommands commands = new DeviceCommands()
            {
                Commands = new List<DeviceStatus>()
            };
            DeviceStatus status = new DeviceStatus()
            {
                Code = Code,
                Value = cc.ControlValue == 1
            };
            commands.Commands.Add(status);
            return commands;
        }
        public override List<ValueUpdate> GetValueUpdates(DeviceStatus status, Dictionary<string, DeviceStatus> latestStatus)
        {
            List<ValueUpdate> updates = new List<ValueUpdate>();
            ValueUpdate update = new ValueUpdate()
            {
                Code = status.Code.ToLower(),
                Value = Convert.ToBoolean(status.Value) ? 1 : 0
            };
            updates.Add(update);
            return updates;
        }

    }
}
