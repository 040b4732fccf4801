/*
 * Turns a HomeSeer color control event into a SmartThings colorControl setColor command for one
 * component. The control string is read as six hex digits RRGGBB, converted to HSV, and scaled to
 * 0–100 hue and saturation.
 */
using System;
using System.Collections.Generic;
using ColorMine.ColorSpaces;
using STApi;
using HomeSeer.PluginSdk.Devices.Controls;


namespace HSPI_SmartThings
{
    class ColorControlCommandMapping : ICommandMapping
    {
        class ColorMap
        {
            public double hue { get; set; }

            public double saturation { get; set; }
        }

        private string _component;

        public ColorControlCommandMapping(string component)
        {
            _component = component;
        }

        public DeviceCommand GetCommand(ControlEvent cc)
        {

            DeviceCommand cmd = new DeviceCommand();
            var args = new ColorMap();

            string hexcolor = cc.ControlString;

            ColorMine.ColorSpaces.Rgb rgb = new ColorMine.ColorSpaces.Rgb();

            rgb.R = Convert.ToInt32(hexcolor.Substring(0, 2), 16);
            rgb.G = Convert.ToInt32(hexcolor.Substring(2, 2), 16);
            rgb.B = Convert.ToInt32(hexcolor.Substring(4, 2), 16);

            ColorMine.ColorSpaces.Hsv hsv =  rgb.To<ColorMine.ColorSpaces.Hsv>();

            // ColorMine gives hue in degrees 0–360, so dividing by 3.6 maps it to 0–100; for
            // example, green 00FF00 has H=120 and is sent as 33.
            args.hue = Math.Round(hsv.H / 3.6);
            // Saturation comes as 0–1, so 0.5 becomes 50; brightness (V) is not sent.
            args.saturation = Math.Round(hsv.S * 100.0);

            cmd.Component = _component;
            cmd.Capability = "colorControl";
            cmd.Command = "setColor";
            cmd.Arguments = new List<object> { args };
            return cmd;
        }

    }
}
