/*
 * Converts Tuya integer codes using the decimal scale from the Values JSON. A HomeSeer value times
 * 10^scale is sent to Tuya, and a Tuya value divided by 10^scale comes back. The brightness
 * mapping derives from this class and reuses the parsed type.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using HomeSeer.PluginSdk.Devices.Controls;
using Newtonsoft.Json;
using TuyaApi;

namespace HSPI_Tuya
{
    /// <summary>
    /// This class providers conversions for Status from Tuya values to HS values and vice versa
    /// </summary>
    class IntegerFunctionMapping : BaseFunctionMapping
    {
        /// <summary>
        /// Parsed min, max, scale and step, kept protected so the brightness subclass can remap
        /// against Min and Max.
        /// </summary>
        protected IntegerType _inType;

        public IntegerFunctionMapping(DeviceFunction function)
            : base(function.Code)
        {
            // sample { "min":10,"scale":0,"max":100,"step":1,"unit":""}
            _inType = JsonConvert.DeserializeObject<IntegerType>(function.Values);
        }

        public override DeviceCommands GetCommands(ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus)
        {
            DeviceCommands commands = new DeviceCommands()
            {
                Commands = new List<DeviceStatus>()
            };
            // With scale 1, a control value of 21.5 is sent as 215; the int cast truncates, so
            // 21.57 also becomes 215.
            double scaleDivisor =Math.Pow(10, _inType.Scale);

            DeviceStatus status = new DeviceStatus()
            {
                Code = Code,
                Value = (int)(cc.ControlValue * scaleDivisor)

            };
            commands.Commands.Add(status);
            return commands;
        }

        public override List<ValueUpdate> GetValueUpdates(DeviceStatus status, Dictionary<string, DeviceStatus> latestStatus)
        {
            double scaleDivisor = Math.Pow(10, _inType.Scale);

            List <ValueUpdate> updates = new List<ValueUpdate>();
            ValueUpdate update = new ValueUpdate()
            {
                Code = Code
            };
            if (status.Value is string)
            {
                // Everything but digits, '-' and '.' is stripped, so "215°" reads as 215 and, with
                // scale 1, reports 21.5.
                string value = Regex.Replace((string)status.Value, "[^-.0-9]", "");
                update.Value = Convert.ToDouble(value)/scaleDivisor;
            }
            else
            {
                update.Value = Convert.ToDouble(status.Value) / scaleDivisor;
            }
            updates.Add(update);
            return updates;
        }
    }
}
