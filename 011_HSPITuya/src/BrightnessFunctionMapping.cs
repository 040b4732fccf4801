/*
 * Adapts integer scaling for brightness, so that HomeSeer works in a 1–100 range. In colour work
 * mode, when a colour code exists, a command rewrites the V part of the current HSV colour instead
 * of the brightness code. Otherwise the level is mapped onto the code's own Min..Max. Either way,
 * switch_led is set true when the device reports that code. Status updates are mapped back to
 * 1–100, except in colour mode with colour_data_v2, where none are produced.
 */
using System;
using System.Collections.Generic;
using TuyaApi;

namespace HSPI_Tuya
{
    class BrightnessFunctionMapping : IntegerFunctionMapping
    {
        public BrightnessFunctionMapping(DeviceFunction function)
            :base( function)
        {

        }

        public override DeviceCommands GetCommands(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus)
        {
            DeviceCommands commands = new DeviceCommands();
            commands.Commands = new List<DeviceStatus>();
            DeviceStatus status;

            // Control value is first multiplied by 10^Scale; with Scale 0 the factor is 1.
            double scaleDivisor = Math.Pow(10, _inType.Scale);

            // if we are in color mode, update hsv
            if (latestStatus.ContainsKey("work_mode") &&
                Convert.ToString(latestStatus["work_mode"].Value) == "colour" &&
                (latestStatus.ContainsKey("colour_data_v2") || latestStatus.ContainsKey("colour_data"))
               )
            {
                // colour_data_v2 is preferred when both colour codes are present.
                string colorCommandName = latestStatus.ContainsKey("colour_data_v2") ? "colour_data_v2" : "colour_data";
                // The stored colour may be a JSON string or an already deserialized HSVColor, so
                // both forms are handled; H and S are carried over unchanged.
                HSVColor hsvColor = latestStatus[colorCommandName].Value is string ? Newtonsoft.Json.JsonConvert.DeserializeObject<HSVColor>((string)latestStatus[colorCommandName].Value) : (HSVColor)latestStatus[colorCommandName].Value;
                HSVColor newHsv = new HSVColor();
                newHsv.H = hsvColor.H;
                newHsv.S = hsvColor.S;
                // The 1–100 HomeSeer range is mapped onto 10–1000 for colour_data_v2 and onto
                // 2.55–255 for colour_data, then truncated to int.
                newHsv.V= (int)Utils.CustomScaleValueToCustomScale((
                    cc.ControlValue * scaleDivisor),
                    1,
                    100,
                    colorCommandName == "colour_data_v2" ? 10 : 2.55,
                    colorCommandName == "colour_data_v2" ? 1000 : 255);
                status = new DeviceStatus()
                {
                    Code= colorCommandName,
                    Value=newHsv
                };
            }
            else
            {
                // Outside colour mode the brightness code itself gets the level mapped from 1–100
                // onto the Min..Max from the function's Values.
                status = new DeviceStatus()
                {
                    Code = Code,
                    Value = (int)Utils.CustomScaleValueToCustomScale(
                        (cc.ControlValue * scaleDivisor),
                        1,
                        100,
                        _inType.Min,
                        _inType.Max)
                };
            }
            commands.Commands.Add(status);

            // turn on the light if needed
            if (latestStatus.ContainsKey("switch_led"))
            {
                status = new DeviceStatus()
                {
                    Code = "switch_led",
                    Value = true
                };
                commands.Commands.Add(status);
            }
            return commands;
        }

        public override List<ValueUpdate> GetValueUpdates(DeviceStatus status, Dictionary<string, DeviceStatus> latestStatus)
        {
            List<ValueUpdate> updates = new List<ValueUpdate>();
            // Skipped only in colour mode with colour_data_v2; in colour mode with legacy
            // colour_data, the brightness value is still reported.
            if (!latestStatus.ContainsKey("work_mode") ||
                !(Convert.ToString(latestStatus["work_mode"].Value) == "colour") ||
                !latestStatus.ContainsKey("colour_data_v2")
               )
            {
                updates = base.GetValueUpdates(status, latestStatus);
                foreach (var update in updates)
                {
                    if (update.Value.HasValue)
                        update.Value = Utils.CustomScaleValueToCustomScale(update.Value.Value, _inType.Min, _inType.Max, 1, 100);
                }
            }
            return updates;
        }

    }
}
