/*
 * Converts between HomeSeer colour picks and Tuya HSV colour codes. A command parses an RGB hex
 * string, converts it to HSV with ColorMine, scales S and V to the code's range, and adds
 * switch_led on when that code exists. An incoming colour status gives no colour value back. It
 * only yields a brightness update, derived from V, when the device is in colour work mode and has
 * a brightness code.
 */
using ColorMine.ColorSpaces;
using System;
using System.Collections.Generic;
using TuyaApi;

namespace HSPI_Tuya
{
    class ColorFunctionMapping : BaseFunctionMapping
    {
        public ColorFunctionMapping(string code)
            :base( code)
        {

        }

        public override DeviceCommands GetCommands(HomeSeer.PluginSdk.Devices.Controls.ControlEvent cc, Dictionary<string, DeviceStatus> latestStatus)
        {
            DeviceCommands commands = new DeviceCommands();
            commands.Commands = new List<DeviceStatus>();

            Rgb rgbColor = new Rgb()
            {
                R = Convert.ToInt32(cc.ControlString.Substring(0, 2), 16),
                G = Convert.ToInt32(cc.ControlString.Substring(2, 2), 16),
                B = Convert.ToInt32(cc.ControlString.Substring(4, 2), 16)
            };

            var hsv = rgbColor.To<Hsv>();

            HSVColor tuyaColor = new HSVColor();
            DeviceStatus status = new DeviceStatus();

            // Hue is truncated to whole degrees. ColorMine gives S and V as 0–1 fractions, so V
            // 0.5 becomes 500 for colour_data_v2 or 127.5 otherwise.
            tuyaColor.H = (int)hsv.H;
            // if it happens to be colour_data_v2, scale by 1000, otherwise by 255
            if (Code== "colour_data_v2")
            {
                tuyaColor.S = hsv.S * 1000.0;
                tuyaColor.V = hsv.V * 1000.0;
            }
            else
            { 
                tuyaColor.S = hsv.S * 255.0;
                tuyaColor.V = hsv.V * 255.0;
            }
            status.Code = Code;
            status.Value = tuyaColor;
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
            // As in the brightness mapping, the status value may arrive as a JSON string or as an
            // HSVColor.
            HSVColor tuyaColor = status.Value is string? Newtonsoft.Json.JsonConvert.DeserializeObject<HSVColor>((string)status.Value):(HSVColor)status.Value;
            if (latestStatus.ContainsKey("work_mode") &&
                Convert.ToString(latestStatus["work_mode"].Value) == "colour")
            {
                if (latestStatus.ContainsKey("bright_value_v2") || latestStatus.ContainsKey("bright_value"))
                {
                    ValueUpdate update = new ValueUpdate();
                    // bright_value wins when both brightness codes are present; V is scaled
                    // by the range of the colour code.
                    if (latestStatus.ContainsKey("bright_value"))
                    {
                        update.Code = "bright_value";
                    }
                    else
                    {
                        update.Code = "bright_value_v2";
                    }
                    update.Value = Code == "colour_data_v2"
                        ? Utils.CustomScaleValueToCustomScale(tuyaColor.V, 10, 1000, 1, 100)
                        : Utils.CustomScaleValueToCustomScale(tuyaColor.V, 2.55, 255, 1, 100);
                    updates.Add(update);

                }
            }
            // Empty outside colour mode or when no brightness code is known.
            return updates;
        }

    }
}
