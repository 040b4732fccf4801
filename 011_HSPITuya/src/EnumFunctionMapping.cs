/*
 * Maps a Tuya enum code to HomeSeer numbers by position in the range list from the function's
 * Values JSON: the first entry is 0, the next is 1, and so on. Two dictionaries built in the
 * constructor give lookup in each direction. Values without a mapping produce no command and no
 * update, rather than an error.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using TuyaApi;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_Tuya
{
    class EnumFunctionMapping : BaseFunctionMapping
    {
        private Dictionary<double, string> _hsToTuya;
        private Dictionary<string, double> _tuyaToHs;

        public EnumFunctionMapping(DeviceFunction function)
            : base(function.Code)
        {
            _hsToTuya = new Dictionary<double, string>();
            _tuyaToHs = new Dictionary<string, double>();
            // sample {"range":["past","present","future"]}
            EnumType enumType = JsonConvert.DeserializeObject<EnumType>(function.Values);
            // Null JSON or a missing range leaves both maps empty, so every command and update is
            // dropped. A repeated entry in the range would make Add throw.
            if (enumType != null && enumType.Range != null)
            {
                for (int i = 0; i < enumType.Range.Count; i++)
                {
                    _hsToTuya.Add(i, enumType.Range[i]);
                    _tuyaToHs.Add(enumType.Range[i], i);
                }
            }
        }

        public override DeviceCommands GetCommands(ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus)
        {
            DeviceCommands commands = new DeviceCommands()
            {
                Commands = new List<DeviceStatus>()
            };
            // The control value must equal an index exactly; with the sample range, 1 sends
            // "present" and 1.5 sends nothing.
            if (_hsToTuya.ContainsKey(cc.ControlValue))
            {
                DeviceStatus status = null;
                status = new DeviceStatus()
                {
                    Code = Code,
                    Value = _hsToTuya[cc.ControlValue]
                };
                commands.Commands.Add(status);
            }
            return commands;
        }

        public override List<ValueUpdate> GetValueUpdates(DeviceStatus status, Dictionary<string, DeviceStatus> latestStatus)
        {
            List<ValueUpdate> updates = new List<ValueUpdate>();
            // The status value is matched by its string form against the range entries.
            string key = Convert.ToString(status.Value);
            if (_tuyaToHs.ContainsKey(key))
            {
                ValueUpdate update = new ValueUpdate()
                {
                    Code = Code,
                    Value = _tuyaToHs[key]
                };
                updates.Add(update);
            }
            return updates;
        }

    }
}
