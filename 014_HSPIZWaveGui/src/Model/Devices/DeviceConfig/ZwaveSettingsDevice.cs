/*
 * Builds a catalog of configuration descriptions for specific Z-Wave device models, one internal
 * static factory per model. Each factory fills the identification fields (manufacturer id plus
 * lists of product ids and product types), a title and a UI name prefix. It then appends
 * ZwaveSettingItem entries one at a time to ZwaveSettingItems and returns the device. An item
 * pairs a label and a control kind (textbox or droplist) with two trailing integers; the last is
 * 1, 2 or 4 in every call here. Droplists carry either a list of key/label pairs or a numeric
 * range, and some items add a version_range string. The factories share no state; only the one
 * taking a list parameter keeps an object it did not create itself.
 */
using System;
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Model.Devices.DeviceConfig {
    /// <summary>
    /// A plain holder made of public fields with initializers, so a bare new ZwaveSettingsDevice()
    /// already has non-null empty lists, an empty title and name, and a zero manufacturer id. The
    /// factories below use two styles to fill it. Most replace the lists through an object
    /// initializer. The two floodlight-style factories call Add on the default lists. Both styles
    /// end with the same shape, so consumers never see which one built a device.
    /// </summary>
    public class ZwaveSettingsDevice {
        /// <summary>
        /// Human-readable model name; every factory here assigns it, and it stays an empty string
        /// only when a caller constructs the class directly without setting it.
        /// </summary>
        public string Title = "";
        /// <summary>
        /// A list rather than a single int, so one description can stand for several product ids.
        /// The factories here put one or two values in it. One factory lists two ids and two types,
        /// and another lists two ids with one type. Nothing in this code pairs ids and types by
        /// position, so each list is a set of accepted values on its own.
        /// </summary>
        public List<int> product_id = new List<int>();
        /// <summary>
        /// Same shape and rules as product_id. One factory supplies three types (0x103, 0x203 and
        /// 0x3) against a single product id, and most supply exactly one.
        /// </summary>
        public List<int> product_type = new List<int>();

        /// <summary>
        /// The device name used by the device with space between this string
        /// and what the UI displays the device name as.  The model and id should follow this string
        /// </summary>
        public string default_device_name_for_ui = "";

        /// <summary>
        /// Stays 0 only if no factory sets it; every factory here assigns it. Some write it in
        /// decimal and some in hex: 0x86 in one factory is 134, the same value another factory
        /// writes as 134, so a search for one spelling misses the other.
        /// </summary>
        public int manufacturer_id = 0;

        /// <summary>
        /// Keeps insertion order, so items appear in the order each factory adds them, not sorted
        /// by the fourth constructor argument (the multi-sensor factory adds 0x01, 0x03, 0x04 and
        /// then 0x02). The same fourth argument can appear on more than one item, for example when
        /// items differ only by version_range, so the list must not be treated as keyed by it.
        /// </summary>
        public List<ZwaveSettingItem> ZwaveSettingItems = new List<ZwaveSettingItem>();

        /// <summary>
        /// Builds a two-item description. Both items are textboxes of width 2, and the label ranges
        /// (10-600 and 1-1440) pass 255, the largest value one unsigned byte holds, so they need
        /// the wider field.
        /// </summary>
        internal static ZwaveSettingsDevice EverspringSoundSirenSetting() {
            // The object initializer runs after the field initializers, so the new single-element
            // product_id and product_type lists replace the empty defaults rather than adding to
            // them. ZwaveSettingItems keeps its default empty list and is filled by the Add calls
            // below.
            ZwaveSettingsDevice device =  new ZwaveSettingsDevice {
                Title = "Everspring Voice Siren",
                manufacturer_id = 96,
                product_id = new List<int> {3},
                product_type = new List<int> {12},
                default_device_name_for_ui = "Voice Siren"
            };

            // The same local item variable is reused for every entry. This is harmless because
            // each assignment creates a new ZwaveSettingItem before the Add, so the list never
            // holds one object twice.
            ZwaveSettingItem item = new ZwaveSettingItem("Siren Alarm Period (10-600 seconds)", control_type_value.textbox, "Value", 1, 2);
                       device.ZwaveSettingItems.Add(item);

            // The label range 1-1440 minutes reaches a full day; 1440 exceeds 255, so width 2 is
            // the smallest of the widths used here that fits it.
            item = new ZwaveSettingItem("Temp/Humidity Report Interval (1-1440 minutes)",
                control_type_value.textbox, "Value", 2, 2);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Mixes 1-byte droplists that carry option lists with 2-byte textboxes. The fourth
        /// argument jumps from 7 to 10, from 15 to 20 and from 24 to 30, so each item's number is
        /// an independent literal and nothing assumes contiguous numbering. The product type 0x102
        /// is 258 in decimal.
        /// </summary>
        internal static ZwaveSettingsDevice AeonTrisensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Aeon Trisensor",
                manufacturer_id = 881,
                product_id = new List<int> {5},
                product_type = new List<int> {0x102},
                default_device_name_for_ui = "Aeon Trisensor"
            };

            // The motion retrigger and clear times are seconds with no range in the label; they
            // get width 2, so values above 255 are representable.
            ZwaveSettingItem item = new ZwaveSettingItem("Motion Retrigger Time (seconds)", control_type_value.textbox, "Value", 1, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Motion Clear Time (seconds)", control_type_value.textbox, "Value", 2, 2);
            device.ZwaveSettingItems.Add(item);

            // The label range 0-11 fits in one byte, so this item uses width 1, while the timing
            // items above use 2. The label also gives the meaning of the ends: 0 disables the
            // sensor and 11 is most sensitive.
            item = new ZwaveSettingItem("Motion Sensitivity (0-11 0=sensor disabled, 11=most sensitive)",
                control_type_value.textbox, "Value", 3, 1);
            device.ZwaveSettingItems.Add(item);

            // Setting droplist_range_type to options means the choices come from the KeyValuePair
            // entries added next. Each key is the number tied to the choice and the string is only
            // its display label. Changing a label text is therefore cosmetic, but changing a key
            // changes the value the setting represents.
            item = new ZwaveSettingItem("Binary Sensor Report Enable", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Four keys, 0 to 3, that read as two on/off flags per the labels. 1 enables group 2
            // only, 2 enables group 3 only, and 3 enables both, which is 1 + 2. Key 0 disables
            // both.
            item = new ZwaveSettingItem("Disable BASIC_SET to Associated Nodes", control_type_value.droplist,
                "Value", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable All"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled Group 2 Basic Set, Group 3 Disabled"));
            item.options.Add(new KeyValuePair<int, string>(2, "Enabled Group 3 Basic Set, Group 2 Disabled"));
            item.options.Add(new KeyValuePair<int, string>(3, "Enabled Group 2 and Group 3 Basic Set"));
            device.ZwaveSettingItems.Add(item);

            // Six choices keyed 0-5, added in key order. Elsewhere in this file keys are sometimes
            // added out of order, so the position of an option in the list is never its value;
            // only the key is.
            item = new ZwaveSettingItem("Basic Set Value Settings for Group 2", control_type_value.droplist, "Value",
                6, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0,
                "Send BASIC_SET 0xFF to devices in group 2 when motion sensed, 0x00 when cleared"));
            item.options.Add(new KeyValuePair<int, string>(1,
                "Send BASIC_SET 0x00 to devices in group 2 when motion sensed, 0xFF when cleared"));
            item.options.Add(new KeyValuePair<int, string>(2, "Send BASIC_SET 0xFF to devices in group 2 when motion sensed"));
            item.options.Add(new KeyValuePair<int, string>(3, "Send BASIC_SET 0x00 to devices in group 2 when motion sensed"));
            item.options.Add(new KeyValuePair<int, string>(4, "Send BASIC_SET 0x00 to devices in group 2 when motion is cleared"));
            item.options.Add(new KeyValuePair<int, string>(5, "Send BASIC_SET 0xFF to devices in group 2 when motion is cleared"));
            device.ZwaveSettingItems.Add(item);

            // The label says temp = value * .1, so a stored 250 stands for 25.0 and the label
            // range -400..1185 spans -40.0 to 118.5 degrees. The negative end needs the 2-byte
            // field read as signed, whose range -32768..32767 covers it.
            item = new ZwaveSettingItem("Temperature Alarm Value (-400-1185)(temp=value*.1)",
                control_type_value.textbox, "Value", 7, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Indicate Disable", control_type_value.droplist, "Value", 10, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable LED Blink"));
            item.options.Add(new KeyValuePair<int, string>(1, "Blink LED when motion sensed"));
            device.ZwaveSettingItems.Add(item);

            // The same eight-entry colour table (0 Disabled, 1-7 colours) is rebuilt for each LED
            // item below. Every item gets its own options list, so editing one table here does not
            // change the others, and a new colour must be added to each item separately.
            item = new ZwaveSettingItem("LED Color for Motion Event", control_type_value.droplist, "Value", 11, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(5, "Pink"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "Purple"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Color for Temperature Sensor Report", control_type_value.droplist, "Value", 12, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(5, "Pink"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "Purple"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Color Light Sensor Report", control_type_value.droplist, "Value", 13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(5, "Pink"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "Purple"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Color for Battery Report", control_type_value.droplist, "Value", 14, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(5, "Pink"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "Purple"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Color for Wake Up Notification Report", control_type_value.droplist, "Value", 15, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(5, "Pink"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "Purple"));
            device.ZwaveSettingItems.Add(item);

            // A two-choice unit switch. Per the label, the key chosen here decides whether the
            // temperature items below are read as Celsius or Fahrenheit; the items themselves
            // carry no unit flag.
            item = new ZwaveSettingItem("Temperature Scale Setting", control_type_value.droplist, "Value", 20, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Celsius"));
            item.options.Add(new KeyValuePair<int, string>(1, "Fahrenheit"));
            device.ZwaveSettingItems.Add(item);

            // The label maps 20 to a threshold of 2 degrees either way, so one unit is 0.1 degree.
            // 250, the top of the label range, means 25.0 degrees, and 5 means half a degree.
            item = new ZwaveSettingItem("Temperature Threshold to Report (0-250)(20=-2 or +2 degree)",
                control_type_value.textbox, "Value", 21, 2);
            device.ZwaveSettingItems.Add(item);

            // 10000 lux needs more than one byte, so width 2 is used; 10000 is below 65535, the
            // largest unsigned 16-bit value.
            item = new ZwaveSettingItem("Light Threshold to Report (0-10000 lux)",
                control_type_value.textbox, "Value", 22, 2);
            device.ZwaveSettingItems.Add(item);

            // 32767 is the largest positive signed 16-bit value, so the label range 1-32767 fits
            // width 2 whether the device reads it as signed or unsigned.
            item = new ZwaveSettingItem("Temperature Sensor Report Interval (1-32767 seconds)",
                control_type_value.textbox, "Value", 23, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Light Sensor Report Interval (1-32767 seconds)",
                control_type_value.textbox, "Value", 24, 2);
            device.ZwaveSettingItems.Add(item);

            // With temp = value * .1, the label range -200 to +200 is an offset of -20.0 to +20.0
            // degrees. For example, -15 lowers readings by 1.5 degrees.
            item = new ZwaveSettingItem("Temperature Offset Value (-200 to +200)(temp=value*.1)",
                control_type_value.textbox, "Value", 30, 2);
            device.ZwaveSettingItems.Add(item);

            // The range -1000 to +1000 lux lies outside the signed single-byte range of -128 to
            // 127, so the offset needs width 2 and a signed reading.
            item = new ZwaveSettingItem("Light Intensity Offset Value (-1000 to +1000 lux)",
                control_type_value.textbox, "Value", 31, 2);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Identified by one product id and three product types. Three report-group droplists each
        /// carry a separately built fifteen-entry option table, and three textboxes give the
        /// matching report intervals. All six items use width 4.
        /// </summary>
        internal static ZwaveSettingsDevice AeonZw116NanoSwitchSetting() 
        {
            // Three product types share this one description, so devices reporting any of 0x103,
            // 0x203 or 0x3 with product id 0x74 map to the same item set.
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Aeon Nano Switch ZW-116",
                manufacturer_id = 134,
                product_id = new List<int> {0x74},
                product_type = new List<int> {0x103, 0x203, 0x3},
                default_device_name_for_ui = "Aeon Nano Switch ZW-116"
            };

            // The option keys are bit sums: 1 is KWH, 2 Watts, 4 Volts and 8 Amps, and each
            // combined label is the sum of its parts. For example, 13 = 8 + 4 + 1 is Amps, Volts
            // and KWH, and 15 sets all four. Key 0, no reports, is not offered.
            ZwaveSettingItem item = new ZwaveSettingItem("Reports sent to Report Group 1", control_type_value.droplist, "Value", 0x65, 4);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "KWH"));
            item.options.Add(new KeyValuePair<int, string>(2, "Watts"));
            item.options.Add(new KeyValuePair<int, string>(3, "KWH and Watts"));
            item.options.Add(new KeyValuePair<int, string>(4, "Volts"));
            item.options.Add(new KeyValuePair<int, string>(5, "Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(6, "Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(7, "Volts Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(8, "Amps"));
            item.options.Add(new KeyValuePair<int, string>(9, "Amps and KWH"));
            item.options.Add(new KeyValuePair<int, string>(10, "Amps and Watts"));
            item.options.Add(new KeyValuePair<int, string>(11, "Amps Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(12, "Amps and Volts"));
            item.options.Add(new KeyValuePair<int, string>(13, "Amps Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(14, "Amps Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(15, "Amps Volts Watts and KWH"));
            device.ZwaveSettingItems.Add(item);

            // The same fifteen bit-sum pairs as the group 1 item, rebuilt as a separate list, so
            // the three groups can be edited independently.
            item = new ZwaveSettingItem("Reports sent to Report Group 2", control_type_value.droplist, "Value", 0x66, 4);
            item.options.Add(new KeyValuePair<int, string>(1, "KWH"));
            item.options.Add(new KeyValuePair<int, string>(2, "Watts"));
            item.options.Add(new KeyValuePair<int, string>(3, "KWH and Watts"));
            item.options.Add(new KeyValuePair<int, string>(4, "Volts"));
            item.options.Add(new KeyValuePair<int, string>(5, "Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(6, "Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(7, "Volts Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(8, "Amps"));
            item.options.Add(new KeyValuePair<int, string>(9, "Amps and KWH"));
            item.options.Add(new KeyValuePair<int, string>(10, "Amps and Watts"));
            item.options.Add(new KeyValuePair<int, string>(11, "Amps Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(12, "Amps and Volts"));
            item.options.Add(new KeyValuePair<int, string>(13, "Amps Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(14, "Amps Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(15, "Amps Volts Watts and KWH"));
            device.ZwaveSettingItems.Add(item);

            // The group 3 table is again a fresh copy of the same fifteen bit-sum pairs; a
            // combined choice is still the sum of 1, 2, 4 and 8.
            item = new ZwaveSettingItem("Reports sent to Report Group 3", control_type_value.droplist, "Value", 0x67, 4);
            item.options.Add(new KeyValuePair<int, string>(1, "KWH"));
            item.options.Add(new KeyValuePair<int, string>(2, "Watts"));
            item.options.Add(new KeyValuePair<int, string>(3, "KWH and Watts"));
            item.options.Add(new KeyValuePair<int, string>(4, "Volts"));
            item.options.Add(new KeyValuePair<int, string>(5, "Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(6, "Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(7, "Volts Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(8, "Amps"));
            item.options.Add(new KeyValuePair<int, string>(9, "Amps and KWH"));
            item.options.Add(new KeyValuePair<int, string>(10, "Amps and Watts"));
            item.options.Add(new KeyValuePair<int, string>(11, "Amps Watts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(12, "Amps and Volts"));
            item.options.Add(new KeyValuePair<int, string>(13, "Amps Volts and KWH"));
            item.options.Add(new KeyValuePair<int, string>(14, "Amps Volts and Watts"));
            item.options.Add(new KeyValuePair<int, string>(15, "Amps Volts Watts and KWH"));
            device.ZwaveSettingItems.Add(item);

            // The intervals are seconds at width 4, so values above 65535 fit. One day, 86400
            // seconds, already needs more than two bytes.
            item = new ZwaveSettingItem("Report Interval to Group 1 (seconds)", control_type_value.textbox, "Value", 0x6f, 4);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Report Interval to Group 2 (seconds)", control_type_value.textbox, "Value", 0x70, 4);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Report Interval to Group 3 (seconds)", control_type_value.textbox, "Value", 0x71, 4);
            device.ZwaveSettingItems.Add(item);
            return device;
        }

        /// <summary>
        /// Builds two parallel item sets split by version_range: one for strings in 50.0-50.99 and
        /// one for 5.0-5.99, plus one item limited to 50.4-50.99. Pairs share the label and the
        /// fourth argument but can differ in width. Which entries apply to a device therefore
        /// depends entirely on how version_range is matched against its firmware.
        /// </summary>
        internal static ZwaveSettingsDevice BravoBexWd100DimmerSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HS-WD100+ Dimmer",
                manufacturer_id = 12,
                product_id = new List<int> {0x3034},
                product_type = new List<int> {0x4447},
                default_device_name_for_ui = "BravoBex HS-WD100+ Dimmer"
            };

            // The first description of parameter 4, at width 2, limited to 50.0-50.99.
            ZwaveSettingItem item = new ZwaveSettingItem("Switch Orientation", control_type_value.droplist, "Value", 4, 2);
            item.version_range = "50.0-50.99";
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reversed"));
            device.ZwaveSettingItems.Add(item);

            // The second entry for the same label and fourth argument 4, differing only in
            // version_range and in width 1 instead of 2. Both stay in the list, so
            // ZwaveSettingItems can hold more than one description of a parameter.
            item = new ZwaveSettingItem("Switch Orientation", control_type_value.droplist, "Value", 4, 1);
            item.version_range = "5.0-5.99";
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reversed"));
            device.ZwaveSettingItems.Add(item);

            // Ramp rate step 1-99 fits one byte, but under the 50.x range it is declared at width
            // 2. The 5.x twin further down uses width 1.
            item = new ZwaveSettingItem("Remote Ramp Rate Step (1-99))",
                control_type_value.textbox, "Value", 7, 2);
            item.version_range = "50.0-50.99";
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Remote Ramp Rate Timer (1-255 1=10 milliseconds)",
                control_type_value.textbox, "Value", 8, 2);
            item.version_range = "50.0-50.99";
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Local Ramp Rate Step (1-99))",
                control_type_value.textbox, "Value", 9, 2);
            item.version_range = "50.0-50.99";
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Local Ramp Rate Timer (1-255 1=10 milliseconds)",
                control_type_value.textbox, "Value", 10, 2);
            item.version_range = "50.0-50.99";
            device.ZwaveSettingItems.Add(item);

            // The 5.x counterparts repeat the 50.x labels and numbers 7-10. Here the step items (7
            // and 9) are width 1 and the timer items (8 and 10) are width 2.
            item = new ZwaveSettingItem("Remote Ramp Rate Step (1-99))",
                control_type_value.textbox, "Value", 7, 1);
            item.version_range = "5.0-5.99";
            device.ZwaveSettingItems.Add(item);

            // The timer unit is 10 ms per the label, so 100 means one second and 255 means 2.55
            // seconds.
            item = new ZwaveSettingItem("Remote Ramp Rate Timer (1-255 1=10 milliseconds)",
                control_type_value.textbox, "Value", 8, 2);
            item.version_range = "5.0-5.99";
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Local Ramp Rate Step (1-99))",
                control_type_value.textbox, "Value", 9, 1);
            item.version_range = "5.0-5.99";
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Local Ramp Rate Timer (1-255 1=10 milliseconds)",
                control_type_value.textbox, "Value", 10, 2);
            item.version_range = "5.0-5.99";
            device.ZwaveSettingItems.Add(item);

            // 05 is just the integer literal 5, since C# has no octal literals, so this is
            // parameter 5. Key 1 is added before key 0, which puts Lowest first in list order even
            // though its key is 1.
            item = new ZwaveSettingItem("Low Dimming Threshold", control_type_value.droplist,
                "Value", 05, 2);
            item.version_range = "50.4-50.99";
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Lowest"));
            item.options.Add(new KeyValuePair<int, string>(0, "Standard"));
            device.ZwaveSettingItems.Add(item);

            return device;

        }

        /// <summary>
        /// A single-item description: one 2-byte textbox for remote dimming time.
        /// </summary>
        internal static ZwaveSettingsDevice GoapDimmerSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "QUBINO Flush Dimmer 0-10v",
                manufacturer_id = 345,
                product_id = new List<int> {0x53},
                product_type = new List<int> {0x01},
                default_device_name_for_ui = "QUBINO Flush Dimmer 0-10v"
            };

            // 10 ms per step per the label, so 100 means one second. Width 2 lets values pass 255,
            // which would otherwise cap the time at 2.55 seconds.
            ZwaveSettingItem item = new ZwaveSettingItem("Dimming Time Remote (10 msec step)", control_type_value.textbox,
                "Value", 65, 2);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// One description covers two product ids and two product types. The items are mostly
        /// textboxes whose ranges appear only in the label text; no item here sets range_start or
        /// range_end.
        /// </summary>
        internal static ZwaveSettingsDevice FibaroMotionSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Fibaro Motion Sensor",
                manufacturer_id = 271,
                product_id = new List<int> {0x2001, 0x1001},
                product_type = new List<int> {0x800, 0x801},
                default_device_name_for_ui = "Fibaro Motion Sensor"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Motion Sensitivity (8-255) (lower=more sensitive)", control_type_value.textbox, "Value", 1, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Motion Blind Time (0-15)", control_type_value.textbox, "Value", 2, 1);
            device.ZwaveSettingItems.Add(item);

            // Keys are zero-based while the labels count from one: key 0 is 1 pulse and key 3 is 4
            // pulses.
            item = new ZwaveSettingItem("Motion Detection Pulse Counter", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "1 Pulses"));
            item.options.Add(new KeyValuePair<int, string>(1, "2 Pulses"));
            item.options.Add(new KeyValuePair<int, string>(2, "3 Pulses"));
            item.options.Add(new KeyValuePair<int, string>(3, "4 Pulses"));
            device.ZwaveSettingItems.Add(item);

            // Key k stands for 4 × (k + 1) seconds: 0 is 4 s, 1 is 8 s and 3 is 16 s.
            item = new ZwaveSettingItem("Motion Detection Window Time", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "4 Seconds"));
            item.options.Add(new KeyValuePair<int, string>(1, "8 Seconds"));
            item.options.Add(new KeyValuePair<int, string>(2, "12 Seconds"));
            item.options.Add(new KeyValuePair<int, string>(3, "16 Seconds"));
            device.ZwaveSettingItems.Add(item);

            // 1-32767 seconds is the positive signed 16-bit range, so width 2 fits. 32767 s is a
            // little over nine hours.
            item = new ZwaveSettingItem("Motion Detection Alarm Cancellation Delay (1-32767) (seconds)", control_type_value.textbox, "Value", 6, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Tamper Sensitivity (0-121) (0.08g-2g every 0.01g)", control_type_value.textbox, "Value", 20, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Illumination Report Threshold (0-32767 (lux))", control_type_value.textbox, "Value", 40, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Illumination Report Interval (0-32767)", control_type_value.textbox, "Value", 42, 2);
            device.ZwaveSettingItems.Add(item);

            // Steps of 0.1 °C: 25 means 2.5 °C and 255 means 25.5 °C, matching the label. Per the
            // label, 0 is part of the range.
            item = new ZwaveSettingItem("Temperature Report Threshold (0-255 (.1-25.5 C 0.1 step))", control_type_value.textbox, "Value", 60, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Temperature Measure Interval (0-32767)", control_type_value.textbox, "Value", 62, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Temperature Report Interval (0-32767)", control_type_value.textbox, "Value", 64, 2);
            device.ZwaveSettingItems.Add(item);

            // A percentage 0-100 fits one byte.
            item = new ZwaveSettingItem("LED Brightness (0-100%)", control_type_value.textbox, "Value", 81, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Three on/off droplists, a report-type droplist and a battery threshold textbox, all
        /// width 1.
        /// </summary>
        internal static ZwaveSettingsDevice AeotecWallmoteSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "AEOTEC WallMote",
                manufacturer_id = 0x86,
                product_id = new List<int> {0x82},
                product_type = new List<int> {0x0102},
                default_device_name_for_ui = "AEOTEC WallMote"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Touch Sound", control_type_value.droplist, "Value", 1, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Touch Vibration", control_type_value.droplist, "Value", 2, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Button Slide", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // The keys are 0, 1 and 3, with no 2, so this droplist offers exactly three values.
            item = new ZwaveSettingItem("Report Type on Touch", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Send Nothing"));
            item.options.Add(new KeyValuePair<int, string>(1, "Send Central Scene"));
            // 3 has the 1 and 2 bits set, which matches a label that combines central-scene and
            // configuration reports; 1 alone is central scene.
            item.options.Add(new KeyValuePair<int, string>(3, "Send Central Scene and Configuration Report"));
            device.ZwaveSettingItems.Add(item);

            // 10-50 percent fits one byte; the range lives only in the label.
            item = new ZwaveSettingItem("Low Battery Value (10-50 (%))",
                control_type_value.textbox, "Value", 39, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Built with statements instead of an object initializer. product_id and product_type are
        /// the empty lists from the field initializers and each receives one Add, which gives the
        /// same content as assigning new single-element lists.
        /// </summary>
        internal static ZwaveSettingsDevice HsOutdoorFloodLightMotionSensorSettingG2()
        {
            // The parameterless constructor leaves every field at its initializer value, so the
            // Add calls below append to empty lists rather than to shared ones.
            ZwaveSettingsDevice device = new ZwaveSettingsDevice();
            device.Title = "BravoBex Floodlight Sensor G2";
            device.manufacturer_id = 12;
            device.product_id.Add(12);
            device.product_type.Add(0x201);
            device.default_device_name_for_ui = "BravoBex Floodlight Sensor G2";

            // 8-720 seconds passes 255, so width 2.
            ZwaveSettingItem item = new ZwaveSettingItem("On Time (8-720 Seconds)", control_type_value.textbox, "Value", 1, 2);
            device.ZwaveSettingItems.Add(item);

            // The label says light below the threshold lets motion drive the load; 10-900 lux
            // passes 255, hence width 2.
            item = new ZwaveSettingItem("LUX Sensor Threshold (10-900=LUX values under this setting will allow motion to control load)", control_type_value.textbox, "Value", 2, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Luminance/Temp Report Interval (0-1440 Minutes)", control_type_value.textbox, "Value", 3, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Notification Report on Motion", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Key 1 is added before key 0, so the first option in list order is not the zero
            // value.
            item = new ZwaveSettingItem("Load Control Mode", control_type_value.droplist, "Value", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Load is controlled by Z-Wave and Motion/Lux"));
            item.options.Add(new KeyValuePair<int, string>(0, "Load is controlled by Z-Wave only"));
            device.ZwaveSettingItems.Add(item);

            // Here 0 means LUX and motion together and 1 means LUX only, per the labels.
            item = new ZwaveSettingItem("Load Control by Sensor", control_type_value.droplist, "Value", 6, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Load is controlled by LUX and Motion"));
            item.options.Add(new KeyValuePair<int, string>(1, "Load is controlled by LUX only"));
            device.ZwaveSettingItems.Add(item);

            // The offsets use a single signed byte in two's complement. 0 means no offset,
            // positive tenths become keys counting up from 1, and negative tenths become keys
            // counting down from 255. The two groups of keys never overlap.
            item = new ZwaveSettingItem("Temperature Offset Fahrenheit", control_type_value.droplist, "Value", 7, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "No Offset"));
            // f accumulates 0.1 in a double, so it drifts; three additions give
            // 0.30000000000000004. Math.Round on f * 10 snaps the key back to the whole step, 3,
            // and ToString("0.0") prints +0.3. The <= 10 test runs on the drifted value.
            for(double f = 0.1; f <= 10; f+=0.1)
            {
                // The positive key is the offset in tenths: +0.1 is 1, +2.5 is 25.
                item.options.Add(new KeyValuePair<int, string>((int)Math.Round(f * 10), "+" + f.ToString("0.0")));
            }
            // The second loop repeats the same stepping for the negative side, so its entries come
            // after all the positive ones in the list.
            for(double f = 0.1; f <= 10; f += 0.1)
            {
                // The key is 256 − f·10, rounded. f = 0.1 gives 255 and f = 2.5 gives 231, which
                // are the two's-complement bytes of −1 and −25 tenths, that is −0.1 and −2.5
                // degrees.
                item.options.Add(new KeyValuePair<int, string>((int)Math.Round(256 - (f * 10)), "-" + f.ToString("0.0")));
            }
            device.ZwaveSettingItems.Add(item);

            // Distances appear only in the labels; the keys are 0-2.
            item = new ZwaveSettingItem("Motion Sensitivity", control_type_value.droplist, "Value", 8, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Low (20 ft)"));
            item.options.Add(new KeyValuePair<int, string>(1, "Med (32 ft)"));
            item.options.Add(new KeyValuePair<int, string>(2, "High (65 ft)"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// A three-textbox description built in the same statement style as the floodlight factory
        /// above, with product id 11 instead of 12.
        /// </summary>
        internal static ZwaveSettingsDevice HsOutdoorMotionSensorSetting()
        {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice();
            device.Title = "BravoBex Floodlight Sensor";
            device.manufacturer_id = 12;
            device.product_id.Add(11);
            device.product_type.Add(0x201);
            device.default_device_name_for_ui = "BravoBex Floodlight Sensor";

            ZwaveSettingItem item = new ZwaveSettingItem("On Time (8-720 Seconds)", control_type_value.textbox, "Value", 1, 2);
            device.ZwaveSettingItems.Add(item);

            // One number carries three modes, per the label: 255 means motion only, 30-200 means
            // motion plus a LUX threshold, and 0 means no load control. A plain textbox holds all
            // three, with width 2.
            item = new ZwaveSettingItem("Sensor Load Control (255=Motion Only, 30-200=Motion + LUX, 0=No Load Control)",
                control_type_value.textbox, "Value", 2, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Luminance Report Interval (0-1440 Minutes)", control_type_value.textbox, "Value", 3, 2);
            device.ZwaveSettingItems.Add(item);

            return device;
        }
        /// <summary>
        /// A power-monitoring plug: three 1-byte droplists and five thresholds and frequencies. The
        /// widths follow the label ranges. 0-65535 watts needs 2 bytes and 0-255 % needs 1.
        /// 5-2678400 seconds needs 4, because 2678400 exceeds 65535; 2678400 s is 31 days.
        /// </summary>
        internal static ZwaveSettingsDevice ZoozPowerSwitchSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "ZOOZ ZEN15 Power Switch",
                manufacturer_id = 0x27a,
                product_id = new List<int> {0x0d},
                product_type = new List<int> {0x101},
                default_device_name_for_ui = "ZOOZ ZEN15 Power Switch"
            };

            // Simple 0/1 switch at parameter 20.
            ZwaveSettingItem item = new ZwaveSettingItem("Overload Protection", control_type_value.droplist, "Value", 20, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Three power-recovery behaviours keyed 0-2.
            item = new ZwaveSettingItem("Recovery After Power Failure", control_type_value.droplist, "Value", 21, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Last State"));
            item.options.Add(new KeyValuePair<int, string>(1, "Turns On"));
            item.options.Add(new KeyValuePair<int, string>(2, "Stays Off"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("On/Off Status Change Notifications", control_type_value.droplist,
                "Value", 24, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "No Notifications"));
            item.options.Add(new KeyValuePair<int, string>(1, "Send Notification for manual and remote control"));
            item.options.Add(new KeyValuePair<int, string>(2, "Send Notification only for local control"));
            device.ZwaveSettingItems.Add(item);

            // 0x97 is 151. 65535 is the largest unsigned 16-bit value, and 0 turns reporting off
            // per the label.
            item = new ZwaveSettingItem("Watts Value Reporting Threshold (0-65535 watts) (0=No Report)",
                control_type_value.textbox, "Value", 0x97, 2);
            device.ZwaveSettingItems.Add(item);

            // 0x98 is 152. A percentage up to 255 fits one byte.
            item = new ZwaveSettingItem("Watts Percentage Reporting Threshold (0-255 %) (0=No Report)",
                control_type_value.textbox, "Value", 0x98, 1);
            device.ZwaveSettingItems.Add(item);

            // 0xAC to 0xAE are three consecutive parameters, 172-174, for KWH, volts and amps,
            // each width 4. Per the labels, 0 disables the report.
            item = new ZwaveSettingItem("KWH Report Frequency (5-2678400 seconds) (0=No Report)",
                control_type_value.textbox, "Value", 0xAC, 4);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Voltage Report Frequency (5-2678400 seconds) (0=No Report)",
                control_type_value.textbox, "Value", 0xAD, 4);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Amps Report Frequency (5-2678400 seconds) (0=No Report)",
                control_type_value.textbox, "Value", 0xAE, 4);
            device.ZwaveSettingItems.Add(item);


            return device;
        }

        /// <summary>
        /// Uses fourth arguments 3, 4, 13, 14 and 30, like the two wall-switch factories below, but
        /// every item here is its own object. Key 1 of Supported Speeds selects four speeds instead
        /// of three.
        /// </summary>
        internal static ZwaveSettingsDevice HsFanControllerSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HS-FC200+ Fan Controller",
                manufacturer_id = 12,
                product_id = new List<int> {0x01},
                product_type = new List<int> {0x203},
                default_device_name_for_ui = "BravoBex HS-FC200+ Fan Controller"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "On if Load is Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "On if Load is On"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reverse"));
            device.ZwaveSettingItems.Add(item);

            // A 0/1 choice between 3 and 4 speeds.
            item = new ZwaveSettingItem("Supported Speeds", control_type_value.droplist, "Value", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "3 Speed"));
            item.options.Add(new KeyValuePair<int, string>(1, "4 Speed"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Seven colours keyed 0-6 with White at 0. The per-LED status items in the
            // dimmer/switch factory further down use 0 for Off and put White at 7, so one colour
            // name maps to different keys on different items.
            item = new ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "White"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            device.ZwaveSettingItems.Add(item);

            // 1 unit = 100 ms per the label, so 10 stands for one second and 255 for 25.5 seconds.
            item = new ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)",
                control_type_value.textbox, "Value", 30, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Uses the same 3/4/13/14/30 numbers as the fan controller, plus two ramp-rate textboxes
        /// and two droplists whose labels name a minimum firmware. These items carry no
        /// version_range, unlike the other dimmer factory, so that limit exists only in label text.
        /// </summary>
        internal static ZwaveSettingsDevice HsWd200DimmerSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HS-WD200+ Dimmer",
                manufacturer_id = 12,
                product_id = new List<int> {0x3036},
                product_type = new List<int> {0x4447},
                default_device_name_for_ui = "BravoBex HS-WD200+ Dimmer"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off if Load is On"));
            item.options.Add(new KeyValuePair<int, string>(1, "On if Load is On"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reverse"));
            device.ZwaveSettingItems.Add(item);

            // Parameter 12 is added before 11, so list order does not follow the numbers; the
            // range 0-90 is in 1-second units per the label.
            item = new ZwaveSettingItem("Ramp Rate for Local Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 12, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Ramp Rate for Remote Control (0-90) (1=1 second)", control_type_value.textbox, "Value", 11, 1);
            device.ZwaveSettingItems.Add(item);

            // added in 5.14
            item = new ZwaveSettingItem("Low Dimming Threshold (firmware 5.14 or later)", control_type_value.droplist,
                "Value", 05, 1);
            // Fourteen levels keyed 1-14; 0 is not offered.
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "6.5%"));
            item.options.Add(new KeyValuePair<int, string>(2, "8%"));
            item.options.Add(new KeyValuePair<int, string>(3, "9%"));
            item.options.Add(new KeyValuePair<int, string>(4, "10%"));
            item.options.Add(new KeyValuePair<int, string>(5, "11%"));
            item.options.Add(new KeyValuePair<int, string>(6, "12%"));
            item.options.Add(new KeyValuePair<int, string>(7, "13%"));
            item.options.Add(new KeyValuePair<int, string>(8, "14%"));
            item.options.Add(new KeyValuePair<int, string>(9, "15%"));
            item.options.Add(new KeyValuePair<int, string>(10, "16%"));
            item.options.Add(new KeyValuePair<int, string>(11, "17%"));
            item.options.Add(new KeyValuePair<int, string>(12, "18%"));
            item.options.Add(new KeyValuePair<int, string>(13, "19%"));
            item.options.Add(new KeyValuePair<int, string>(14, "20%"));
            device.ZwaveSettingItems.Add(item);

            // Key 1 is added first and means Enabled for this label.
            item = new ZwaveSettingItem("Faster Response/Disable Multitap (firmware 5.12 or later)",
                control_type_value.droplist, "Value", 6, 1);
            item.droplist_range_type = droplist_range_options.options;
            // For this label Enabled is key 1; the switch factory below keys Enabled as 0 on its
            // differently worded Multitap item, so each key follows its own label.
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "White"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            device.ZwaveSettingItems.Add(item);

            // Same 100 ms unit as the fan controller item.
            item = new ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// The switch sibling of the dimmer above, with no ramp or dimming-threshold items. It
        /// shares 3, 4, 13, 14 and 30 and adds a Multitap droplist on 6.
        /// </summary>
        internal static ZwaveSettingsDevice HsWs200SwitchSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HS-WS200+ Switch",
                manufacturer_id = 12,
                product_id = new List<int> {0x3035},
                product_type = new List<int> {0x4447},
                default_device_name_for_ui = "BravoBex HS-WS200+ Switch"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off if Load is On"));
            item.options.Add(new KeyValuePair<int, string>(1, "On if Load is On"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reverse"));
            device.ZwaveSettingItems.Add(item);

            // 0 is Enabled and 1 Disabled here; the order of the Add calls matches the key order.
            item = new ZwaveSettingItem("Multitap (firmware 5.12 or later)", control_type_value.droplist, "Value", 6, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Enabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Disabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "White"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Covers two product ids under one product type. Beyond the shared items it adds seven
        /// per-LED colour items (21-27) and a wire-mode item (32).
        /// </summary>
        internal static ZwaveSettingsDevice HsWx300Settings() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HS-WX300 Dimmer/Switch",
                manufacturer_id = 12,
                product_id = new List<int> {0x4036, 0x4037},
                product_type = new List<int> {0x4447},
                default_device_name_for_ui = "BravoBex HS-WX300 Dimmer/Switch"
            };

            // The labels here describe LED behaviour while the load is off, unlike the on-state
            // wording of the sibling factories.
            ZwaveSettingItem item = new ZwaveSettingItem("Bottom LED Operation", control_type_value.droplist, "Value", 3, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off if Load is Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "On if Load is Off"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Paddle Operation", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal"));
            item.options.Add(new KeyValuePair<int, string>(1, "Reverse"));
            device.ZwaveSettingItems.Add(item);

            // Each label gives two percentages, one for 3-wire and one for 2-wire, for a single
            // key. Only the key is held, and per the labels the wiring decides which percentage
            // applies.
            item = new ZwaveSettingItem("Low Dimming Threshold (Dimmer Mode Only) 3Wire/2Wire",
                control_type_value.droplist, "Value", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "16%/25%"));
            item.options.Add(new KeyValuePair<int, string>(2, "16.8%/25.4%"));
            item.options.Add(new KeyValuePair<int, string>(3, "17.5%/25.8%"));
            item.options.Add(new KeyValuePair<int, string>(4, "18.2%/26.2%"));
            item.options.Add(new KeyValuePair<int, string>(5, "19%/26.6%"));
            item.options.Add(new KeyValuePair<int, string>(6, "19.6%/27%"));
            item.options.Add(new KeyValuePair<int, string>(7, "20.2%/27.3%"));
            item.options.Add(new KeyValuePair<int, string>(8, "21%/27.6%"));
            item.options.Add(new KeyValuePair<int, string>(9, "21.8%/27.9%"));
            item.options.Add(new KeyValuePair<int, string>(10, "22.4%/28.2%"));
            item.options.Add(new KeyValuePair<int, string>(11, "23.2%/28.5%"));
            item.options.Add(new KeyValuePair<int, string>(12, "23.9%/28.8%"));
            item.options.Add(new KeyValuePair<int, string>(13, "24.5%/29%"));
            item.options.Add(new KeyValuePair<int, string>(14, "25%/30%"));
            device.ZwaveSettingItems.Add(item);

            // Same label as the dimmer's, without the firmware note; 1 is Enabled.
            item = new ZwaveSettingItem("Faster Response/Disable Multitap",
                control_type_value.droplist, "Value", 6, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Ramp Rate for Remote Control (Dimmer Mode Only) (0-90) (1=1 second)", control_type_value.textbox, "Value", 11, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Ramp Rate for Local Control (Dimmer Mode Only) (0-90) (1=1 second)", control_type_value.textbox, "Value", 12, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Status Mode", control_type_value.droplist, "Value", 13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Default LED Color", control_type_value.droplist, "Value", 14, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "White"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            device.ZwaveSettingItems.Add(item);

            // Seven items, 21-27, run bottom to top per the labels. Each builds its own
            // eight-entry list with 0 for Off and 7 for White.
            item = new ZwaveSettingItem("Color for LED 1 (Bottom) in status mode", control_type_value.droplist, "Value", 21, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 2 in status mode", control_type_value.droplist, "Value", 22, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 3 in status mode", control_type_value.droplist, "Value", 23, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 4 in status mode", control_type_value.droplist, "Value", 24, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 5 in status mode", control_type_value.droplist, "Value", 25, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 6 in status mode", control_type_value.droplist, "Value", 26, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Color for LED 7 (Top) in status mode", control_type_value.droplist, "Value", 27, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Off"));
            item.options.Add(new KeyValuePair<int, string>(1, "Red"));
            item.options.Add(new KeyValuePair<int, string>(2, "Green"));
            item.options.Add(new KeyValuePair<int, string>(3, "Blue"));
            item.options.Add(new KeyValuePair<int, string>(4, "Magenta"));
            item.options.Add(new KeyValuePair<int, string>(5, "Yellow"));
            item.options.Add(new KeyValuePair<int, string>(6, "Cyan"));
            item.options.Add(new KeyValuePair<int, string>(7, "White"));
            device.ZwaveSettingItems.Add(item);


            item = new ZwaveSettingItem("Status Mode Blink Frequency (0-255) (1=100 milliseconds)", control_type_value.textbox, "Value", 30, 1);
            device.ZwaveSettingItems.Add(item);

            // 0 is 3-wire and 1 is 2-wire. Per their labels, the threshold and ramp items above
            // apply in dimmer mode only.
            item = new ZwaveSettingItem("Wire Mode", control_type_value.droplist, "Value", 32, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "3 wire with neutral"));
            item.options.Add(new KeyValuePair<int, string>(1, "2 wire no neutral"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Items are added in the order 1, 4, 3, 5, 2, and the list keeps that order.
        /// </summary>
        internal static ZwaveSettingsDevice HsFlexSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex Flex Sensor",
                manufacturer_id = 12,
                product_id = new List<int> {0x01},
                product_type = new List<int> {0x202},
                default_device_name_for_ui = "BravoBex Flex Sensor"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Light Sensitivity (When using light detection cable)", control_type_value.droplist, "Value", 1, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "High"));
            item.options.Add(new KeyValuePair<int, string>(1, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(2, "Low"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Notification Buzzer", control_type_value.droplist, "Value", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // 30-255 seconds fits one byte. The battery-mode interval is fixed by the device per
            // the label, so only line-power timing is settable here.
            item = new ZwaveSettingItem("Temperature Reporting Interval when on Line Power (30-255 Seconds) (Reports every 60 min on battery)",
                control_type_value.textbox, "Value", 3, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Light Detection Delay (0-20 Seconds) (When using light detection cable)",
                control_type_value.textbox, "Value", 5, 1);
            device.ZwaveSettingItems.Add(item);


            // Keys do not follow the minutes: 0 is every 10, 1 every 5 and 2 every 30.
            item = new ZwaveSettingItem("Water Detection Beep Frequency (When using water detection cable)", control_type_value.droplist, "Value", 2, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Every 10 Minutes"));
            item.options.Add(new KeyValuePair<int, string>(1, "Every 5 minutes"));
            item.options.Add(new KeyValuePair<int, string>(2, "Every 30 minutes"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Leak sensor whose fourth arguments are mostly hex, 0x0e-0x18, plus 32 in decimal (0x20).
        /// 0x13 appears twice, split by version_range 1.0-1.2 and 1.3-1.9, with labels giving
        /// minutes under the first range and tens of minutes under the second.
        /// </summary>
        internal static ZwaveSettingsDevice HsLs100Setting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex Leak Sensor HS-LS100+",
                manufacturer_id = 12,
                product_id = new List<int> {0x0a},
                product_type = new List<int> {0x201},
                default_device_name_for_ui = "BravoBex Leak Sensor"
            };

            // 0x0e is 14; a plain on/off switch.
            ZwaveSettingItem item = new ZwaveSettingItem("Enable Basic Set Command to device in group 2",
                control_type_value.droplist, "Value", 0x0e, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // The keys are inverted relative to the sent value: key 0 sends 255 and key 1 sends 0.
            item = new ZwaveSettingItem("Reverse Basic Set Command to device in group 2", control_type_value.droplist, "Value",
                0x0f, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Send 255"));
            item.options.Add(new KeyValuePair<int, string>(1, "Send 0"));
            device.ZwaveSettingItems.Add(item);

            // 0-255 minutes at width 1; 0x11 is 17.
            item = new ZwaveSettingItem("Leak Alarm Interval (0-255 minutes)",
                control_type_value.textbox, "Value", 0x11, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Device Moved Notification", control_type_value.droplist, "Value", 0x12, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Temperature Report Interval (0-255 minutes)", control_type_value.textbox,
                "Value", 0x13, 1);
            item.version_range = "1.0-1.2";
            device.ZwaveSettingItems.Add(item);

            // Under 1.3-1.9 the value is tens of minutes: 3 means 30 minutes and 24 means 240.
            item = new ZwaveSettingItem("Temperature Report Interval (3-240) (x10 for total minutes, 3=30 min)",
                control_type_value.textbox, "Value", 0x13, 1);
            item.version_range = "1.3-1.9";
            device.ZwaveSettingItems.Add(item);

            // Both temperature triggers (0x14 and 0x16) use width 2, since 2570 exceeds the 255
            // that one byte holds.
            item = new ZwaveSettingItem("High Temperature Trigger Value (670-2570) (-67 to 257 degrees F)",
                control_type_value.textbox, "Value", 0x14, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Low Temperature Trigger Value (670-2570) (-67 to 257 degrees F)",
                control_type_value.textbox, "Value", 0x16, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Blink LED When Alarm Triggered", control_type_value.droplist, "Value", 0x18, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Decimal 32 sits among hex numbers; it equals 0x20.
            item = new ZwaveSettingItem("Low Battery Notification (10-50 (%))",
                control_type_value.textbox, "Value", 32, 1);
            device.ZwaveSettingItems.Add(item);

            // 0x17 is added last although it is numbered before 0x18, so it appears at the end of
            // the list.
            item = new ZwaveSettingItem("Send Binary Sensor Report for Water",
                control_type_value.droplist, "Value", 0x17, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Identification only. No items are added, so ZwaveSettingItems stays the empty list from
        /// the field initializer, and callers get a recognizable device with nothing to configure.
        /// </summary>
        internal static ZwaveSettingsDevice HsDs100Setting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex Door/Window Sensor",
                manufacturer_id = 12,
                product_id = new List<int> {0x08},
                product_type = new List<int> {0x201},
                default_device_name_for_ui = "BravoBex Door/Window Sensor"
            };

            return device;
        }

        /// <summary>
        /// Motion sensor with hex numbers 0x0c-0x13 plus decimal 32.
        /// </summary>
        internal static ZwaveSettingsDevice HsMs100Setting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex Motion Sensor",
                manufacturer_id = 12,
                product_id = new List<int> {0x09},
                product_type = new List<int> {0x201},
                default_device_name_for_ui = "BravoBex Motion Sensor"
            };

            // 0-65535 is the full unsigned 16-bit range, so width 2.
            ZwaveSettingItem item = new ZwaveSettingItem("PIR Timeout Duration (0-65535 seconds)", control_type_value.textbox, "Value", 0x12, 2);
            device.ZwaveSettingItems.Add(item);

            // Keys 1-8 have labels equal to the keys, and 0 is not offered.
            item = new ZwaveSettingItem("PIR Sensitivity (higher is more sensitive)", control_type_value.droplist, "Value", 0x0c, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "1"));
            item.options.Add(new KeyValuePair<int, string>(2, "2"));
            item.options.Add(new KeyValuePair<int, string>(3, "3"));
            item.options.Add(new KeyValuePair<int, string>(4, "4"));
            item.options.Add(new KeyValuePair<int, string>(5, "5"));
            item.options.Add(new KeyValuePair<int, string>(6, "6"));
            item.options.Add(new KeyValuePair<int, string>(7, "7"));
            item.options.Add(new KeyValuePair<int, string>(8, "8"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable Basic Set Command to device in group 2", control_type_value.droplist, "Value", 0x0e, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable Binary Sensor for Motion", control_type_value.droplist, "Value", 0x13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Reverse Basic Set Command to device in group 2", control_type_value.droplist, "Value", 0x0F, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Send 255"));
            item.options.Add(new KeyValuePair<int, string>(1, "Send 0"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Device Moved Notification", control_type_value.droplist, "Value", 0x11, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Low Battery Notification (10-50 (%))", control_type_value.textbox, "Value", 32, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Four 1-byte textboxes added in the order 0x01, 0x03, 0x04, 0x02. The UI name is shorter
        /// than the title.
        /// </summary>
        internal static ZwaveSettingsDevice Hsm200Settings() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "BravoBex HSM200 Multi-sensor",
                manufacturer_id = 12,
                product_id = new List<int> {0x01},
                product_type = new List<int> {0x04},
                default_device_name_for_ui = "HSM200"
            };

            // 0-127 fits a signed byte. Per the label, 0 means motion never times out.
            ZwaveSettingItem item = new ZwaveSettingItem("Motion OFF delay (0-127 minutes 0=no timeout, always send motion)", control_type_value.textbox, "Value", 0x01, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Light report interval (0-127 minutes 0=no report)",
                control_type_value.textbox, "Value", 0x03, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Temperature report interval (0-127 minutes 0=no report)",
                control_type_value.textbox, "Value", 0x04, 1);
            device.ZwaveSettingItems.Add(item);

            // 0-99 percent, with 0 sending off per the label.
            item = new ZwaveSettingItem("Associated device ON level (0-99% 0=Send Off)",
                control_type_value.textbox, "Value", 0x02, 1);
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Sensitivity keys 1-3 run Low to High here. The switch-sensor factories below key 1 as
        /// High and 3 as Low, so the same wording maps to opposite keys between models.
        /// </summary>
        internal static ZwaveSettingsDevice JascoMotionSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "GE-Jasco Motion Sensor",
                manufacturer_id = 99,
                product_id = new List<int> {0x3133},
                product_type = new List<int> {0x4953},
                default_device_name_for_ui = "GE-Jasco Motion Sensor"
            };

            // 0x0d is 13; three levels keyed 1-3.
            ZwaveSettingItem item = new ZwaveSettingItem("PIR Sensitivity", control_type_value.droplist, "Value", 0x0d, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Low"));
            item.options.Add(new KeyValuePair<int, string>(2, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(3, "High"));
            device.ZwaveSettingItems.Add(item);

            // Per the label, 1-60 are minutes and 255 means 5 seconds, so one byte mixes two
            // units.
            item = new ZwaveSettingItem("PIR Timeout Duration (1 min to 60 min or 255=5 seconds)", control_type_value.textbox, "Value", 0x12, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("LED Enable with PIR Trigger", control_type_value.droplist, "Value", 28, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// The longest factory. Items are added as 0x01, then 0x0a-0x13, then 0x02-0x09. Its
        /// textboxes also set range_start and range_end, which none of the factories above do.
        /// </summary>
        internal static ZwaveSettingsDevice JascoDimmerSwitchSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "GE-Jasco Dimmer Switch-Sensor",
                manufacturer_id = 99,
                product_id = new List<int> {0x3034},
                product_type = new List<int> {0x494d},
                default_device_name_for_ui = "GE-Jasco Dimmer Switch-Sensor"
            };

            // Sensor Timeout keys equal the minutes (1, 5, 15, 30), except 0 for 5 seconds and 255
            // for Disable. The third constructor argument is "Time" here rather than "Value".
            ZwaveSettingItem item = new ZwaveSettingItem("Sensor Timeout", control_type_value.droplist, "Time", 0x01, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "5 Sec"));
            item.options.Add(new KeyValuePair<int, string>(1, "1 Min"));
            item.options.Add(new KeyValuePair<int, string>(5, "5 Min"));
            item.options.Add(new KeyValuePair<int, string>(15, "15 Min"));
            item.options.Add(new KeyValuePair<int, string>(30, "30 Min"));
            item.options.Add(new KeyValuePair<int, string>(255, "Disable"));
            device.ZwaveSettingItems.Add(item);

            // Width 2 with explicit bounds 1-255, the same span as the label.
            item = new ZwaveSettingItem("Dimming steps (1-255)", control_type_value.textbox, "Steps", 0x0a, 2);
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Dimming steps/levels with ALL ON/OFF (1-99)", control_type_value.textbox, "Steps", 0x0b, 1);
            item.range_start = 1;
            item.range_end = 99;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Dimming timing of steps with ALL ON/OFF (1-255)", control_type_value.textbox, "Steps", 0x0c, 2);
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Sensor Sensitivity", control_type_value.droplist, "Value", 0x0d, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "High"));
            item.options.Add(new KeyValuePair<int, string>(2, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(3, "Low"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Light Sensing", control_type_value.droplist, "Value", 0x0e, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Sparse keys, width 2: 0-4 for off and 10-45 seconds, then 110 for 27 minutes.
            // Nothing in between is offered.
            item = new ZwaveSettingItem("Reset Cycle", control_type_value.droplist, "Value", 0x0f, 2);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "10 Sec"));
            item.options.Add(new KeyValuePair<int, string>(2, "20 Sec"));
            item.options.Add(new KeyValuePair<int, string>(3, "30 Sec"));
            item.options.Add(new KeyValuePair<int, string>(4, "45 Sec"));
            item.options.Add(new KeyValuePair<int, string>(110, "27 Min"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Switch Mode", control_type_value.droplist, "Value", 0x10, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Switch Level (0-99)", control_type_value.textbox, "Level", 0x11, 1);
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Dim Up Rate", control_type_value.droplist, "Value", 0x12, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Fast"));
            item.options.Add(new KeyValuePair<int, string>(1, "Slow"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Exclusion Mode", control_type_value.droplist, "Value", 0x13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal Exclusion"));
            item.options.Add(new KeyValuePair<int, string>(1, "Alternate Exclusion"));
            device.ZwaveSettingItems.Add(item);

            // 0-99 or 255 per the label; no bounds are set on the item.
            item = new ZwaveSettingItem("Associated Light Brightness (0-99 or 255 for default)", control_type_value.textbox, "Level",
                0x02, 1);
            device.ZwaveSettingItems.Add(item);

            // Three modes keyed 1-3; 0 is not offered.
            item = new ZwaveSettingItem("Operation Mode", control_type_value.droplist, "Value", 0x03, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Manual"));
            item.options.Add(new KeyValuePair<int, string>(2, "Vacancy"));
            item.options.Add(new KeyValuePair<int, string>(3, "Occupancy"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Association Mode", control_type_value.droplist, "Value", 0x04, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Invert Switch", control_type_value.droplist, "Value", 0x05, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Motion Sensor Enable", control_type_value.droplist, "Value", 0x06, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // Explicit bounds 1-99 with width 1; the two timing items around it use width 2 with
            // 1-255.
            item = new ZwaveSettingItem("Dimming steps/levels remote (1-99)", control_type_value.textbox, "Steps", 0x07, 1);
            item.range_start = 1;
            item.range_end = 99;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Dimming timing steps/levels remote (1-255)", control_type_value.textbox, "Steps", 0x08, 2);
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Dimming adjust steps levels (1-99)", control_type_value.textbox, "Steps", 0x09, 1);
            item.range_start = 1;
            item.range_end = 99;
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// The same sensor and mode items as the dimmer switch-sensor, minus 0x07-0x0c and
        /// 0x10-0x12. The product type 0x494d matches the dimmer, and only the product id differs.
        /// </summary>
        internal static ZwaveSettingsDevice JascoSwitchSetting() {
                        ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                            Title = "GE-Jasco Switch-Sensor",
                manufacturer_id = 99,
                product_id = new List<int> {0x3032},
                product_type = new List<int> {0x494d},
                default_device_name_for_ui = "GE-Jasco Switch-Sensor"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Sensor Timeout", control_type_value.droplist, "Time", 0x01, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "5 Sec"));
            item.options.Add(new KeyValuePair<int, string>(1, "1 Min"));
            item.options.Add(new KeyValuePair<int, string>(5, "5 Min"));
            item.options.Add(new KeyValuePair<int, string>(15, "15 Min"));
            item.options.Add(new KeyValuePair<int, string>(30, "30 Min"));
            item.options.Add(new KeyValuePair<int, string>(255, "Disable"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Sensor Sensitivity", control_type_value.droplist, "Value", 0x0d, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "High"));
            item.options.Add(new KeyValuePair<int, string>(2, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(3, "Low"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Light Sensing", control_type_value.droplist, "Value", 0x0e, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // The same sparse Reset Cycle table as the dimmer's, rebuilt here.
            item = new ZwaveSettingItem("Reset Cycle", control_type_value.droplist, "Value", 0x0f, 2);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable"));
            item.options.Add(new KeyValuePair<int, string>(1, "10 Sec"));
            item.options.Add(new KeyValuePair<int, string>(2, "20 Sec"));
            item.options.Add(new KeyValuePair<int, string>(3, "30 Sec"));
            item.options.Add(new KeyValuePair<int, string>(4, "45 Sec"));
            item.options.Add(new KeyValuePair<int, string>(110, "27 Min"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Exclusion Mode", control_type_value.droplist, "Value", 0x13, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Normal Exclusion"));
            item.options.Add(new KeyValuePair<int, string>(1, "Alternate Exclusion"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Associated Light Brightness (0-99 or 255 for default)", control_type_value.textbox, "Level",
                0x02, 1);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Operation Mode", control_type_value.droplist, "Value", 0x03, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Manual"));
            item.options.Add(new KeyValuePair<int, string>(2, "Vacancy"));
            item.options.Add(new KeyValuePair<int, string>(3, "Occupancy"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Association Mode", control_type_value.droplist, "Value", 0x04, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Invert Switch", control_type_value.droplist, "Value", 0x05, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Motion Sensor Enable", control_type_value.droplist, "Value", 0x06, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// The first factory to use range droplists. droplist_range_type range, together with
        /// range_start and range_end, defines the choices instead of an options list.
        /// </summary>
        internal static ZwaveSettingsDevice FibaroDimmer2Setting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Fibaro Dimmer 2",
                manufacturer_id = 271,
                product_id = new List<int> {0x2000},
                product_type = new List<int> {0x102},
                default_device_name_for_ui = "Fibaro Dimmer 2"
            };

            // A range droplist from 1 to 100 percent; no options are added, so the bounds alone
            // define the choices.
            ZwaveSettingItem item = new ZwaveSettingItem("Active Power Reports, % change to report", control_type_value.droplist, "%", 0x32, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 100;
            device.ZwaveSettingItems.Add(item);

            // 32767 is the largest positive signed 16-bit value; the bounds are set on a textbox.
            item = new ZwaveSettingItem("Periodic active power and energy reports", control_type_value.textbox, "Seconds", 0x34, 2);
            item.range_start = 1;
            item.range_end = 32767;
            device.ZwaveSettingItems.Add(item);

            // 1 = 0.01 kWh, so 100 is 1 kWh and 255 is 2.55 kWh.
            item = new ZwaveSettingItem("Energy Reports (energy change to send report, 1=.01kwh, 255=2.55kwh)", control_type_value.droplist, "Kwh", 0x35, 2);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable scene activation capability", control_type_value.droplist, "Value", 0x1c, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);
            return device;
        }

        /// <summary>
        /// Five items: range and option droplists plus textboxes for seconds and hours.
        /// </summary>
        internal static ZwaveSettingsDevice DomeMouseTrapSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Mouse Trap",
                manufacturer_id = 543,
                product_id = new List<int> {0x104},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Mouse Trap"
            };

            // A range droplist from 0 to 255. Per the label, 0 is off, 1-99 is a level and 255 is
            // on.
            ZwaveSettingItem item = new ZwaveSettingItem("Value sent with BASIC SET to group 2 when trap is tripped (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 0x01, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 0;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Firing mode,", control_type_value.droplist, "Mode", 0x02, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Continuous"));
            item.options.Add(new KeyValuePair<int, string>(2, "Burst"));
            device.ZwaveSettingItems.Add(item);

            // 100-360 seconds passes 255, so width 2.
            item = new ZwaveSettingItem("High voltage duration time (100-360 seconds)", control_type_value.textbox, "Seconds", 0x03, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 0x04, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // 1-255 hours fits one byte.
            item = new ZwaveSettingItem("LED Alarm duration, amount of time LED blinks after trap is tripped (1-255 hours)", control_type_value.textbox, "Hours", 0x05, 1);
            device.ZwaveSettingItems.Add(item);

            return device;



        }

        /// <summary>
        /// Two on/off droplists (0x05 and 0x06) and one 0-255 level range droplist (0x07).
        /// </summary>
        internal static ZwaveSettingsDevice DomeWaterSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Water Sensor",
                manufacturer_id = 543,
                product_id = new List<int> {0x85},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Water Sensor"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Enable/Disable audible alarm", control_type_value.droplist, "Mode", 0x05, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable water detector", control_type_value.droplist, "Mode", 0x06, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // The same 0/1-99/255 encoding as the mouse-trap level item.
            item = new ZwaveSettingItem("Value sent with BASIC SET to group 2 when water is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 0x07, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 0;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Mixes a 2-byte textbox with range droplists; each range droplist sets both bounds, for
        /// example 5 to 255 for the beep length.
        /// </summary>
        internal static ZwaveSettingsDevice DomeDoorSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Door Sensor",
                manufacturer_id = 600,
                product_id = new List<int> {0x82},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Door Sensor"
            };

            // 1-65535 seconds fits 2 unsigned bytes; 65535 s is just over 18 hours.
            ZwaveSettingItem item = new ZwaveSettingItem("BASIC SET Off Delay. The time after which the device will send a BASIC SET (0) to the device in group 2 (1-65535 seconds)", control_type_value.textbox, "Seconds", 0x01, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Value sent with BASIC SET to group 2 after off delay (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 0x02, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 0;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Time sensor will beep and light LED when water is detected (1-255 minutes)", control_type_value.droplist, "Minutes", 0x01, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Time sensor remains quiet between each reminder alarm (1-255 minutes)", control_type_value.droplist, "Minutes", 0x02, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Time sensor beeps before it is muted (10-255 seconds)", control_type_value.droplist, "Seconds", 0x03, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Length of each beep after initial alarm (5-255 seconds)", control_type_value.droplist, "Seconds", 0x04, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 5;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Takes its items from the caller instead of building them. The list reference is stored
        /// directly, so later changes through either reference show in both, and a null argument
        /// leaves ZwaveSettingItems null. 130 is 0x82, the product id the other door-sensor factory
        /// uses, with the same type but manufacturer 543 instead of 600.
        /// </summary>
        internal static ZwaveSettingsDevice DomeDoorSensor2Setting(List<ZwaveSettingItem> items) {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Door Sensor",
                manufacturer_id = 543,
                product_id = new List<int> {130},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Door Sensor",
                ZwaveSettingItems = items
            };
            return device;
        }



        /// <summary>
        /// Ten items numbered 0x01-0x0a, added in order. They mix range droplists (8-255, 0-255 and
        /// 1-8) with 2-byte textboxes for seconds and lux.
        /// </summary>
        internal static ZwaveSettingsDevice DomeMotionSensorSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Motion Detector",
                manufacturer_id = 543,
                product_id = new List<int> {0x83},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Motion Detector"
            };


            // A range from 8 to 255; per the label, lower values are more sensitive.
            ZwaveSettingItem item = new ZwaveSettingItem("Sensitivity Level (8-255) (8=highest sensitivity)", control_type_value.droplist, "Level", 0x01, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 8;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            // 5-600 seconds needs 2 bytes.
            item = new ZwaveSettingItem("Motion timeout delay (amount of time before sensor sends NO MOTION command back to controller or group 2, 5-600 seconds)", control_type_value.textbox, "Seconds", 0x02, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Value sent with BASIC SET to group 2 when motion is detected (0=0ff, 1-99=level, 255=ON)", control_type_value.droplist, "Level", 0x3, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 0;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable motion detector", control_type_value.droplist, "Mode", 0x04, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // 5-1000 lux needs 2 bytes.
            item = new ZwaveSettingItem("If ambient light mode is enabled, and the LUX level is under this level, a BASIC SET will be sent to group 2 when motion is detected (5-1000 lux)", control_type_value.textbox, "Lux", 0x05, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Retrigger interval. Motion detected commands are delayed by this value (1-8 seconds)", control_type_value.droplist, "Seconds", 0x06, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 8;
            device.ZwaveSettingItems.Add(item);

            // 60-36000 seconds needs 2 bytes and stays below 65535; 36000 s is 10 hours.
            item = new ZwaveSettingItem("Light sensing interval. Time between successive ambient light level reports (60-36000 seconds)", control_type_value.textbox, "Seconds", 0x07, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable ambient light mode, report LUX value to group 2", control_type_value.droplist, "Mode", 0x08, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // 0-255 lux change fits one byte.
            item = new ZwaveSettingItem("Minumum LUX change in order to report a LUX level to controller (0-255 in LUX)", control_type_value.textbox, "Lux Change", 0x09, 1);
           device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable LED, if enabled, LED will flash when motion is detected", control_type_value.droplist, "Mode", 0x0a, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }

        /// <summary>
        /// Ten items numbered 1-10. Per their labels, the two current limits work together, as do
        /// the timer enable (8) and timer minutes (9).
        /// </summary>
        internal static ZwaveSettingsDevice DomePluginSwitchSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome On-Off Plug",
                manufacturer_id = 543,
                product_id = new List<int> {135},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome On-Off Plug"
            };

            ZwaveSettingItem item = new ZwaveSettingItem("Enable/Disable meter periodic reports", control_type_value.droplist, "Mode", 0x01, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "No Perodic Reports"));
            item.options.Add(new KeyValuePair<int, string>(1, "Report at interval"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Amount of time between meter reports to group 1, in seconds 0-65535", control_type_value.textbox, "Seconds", 2, 2);
            device.ZwaveSettingItems.Add(item);

            // A range droplist from 1 to 16 amps.
            item = new ZwaveSettingItem("Max current before power is cut (1-16 amps)", control_type_value.droplist, "Mode", 3, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 16;;
            device.ZwaveSettingItems.Add(item);

            // The label requires this value to stay below the cut-off item's. Both items use the
            // same independent 1-16 range.
            item = new ZwaveSettingItem("Max current before LED flashes yellow (1-16) (must be less than max cut off value)", control_type_value.droplist, "Mode", 4, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 16;;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable LED", control_type_value.droplist, "Mode", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disabled"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // A 1-100 percent range droplist.
            item = new ZwaveSettingItem("Send a meter report if amperage changes by this amount (1-100%)", control_type_value.droplist, "%", 6, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 1;
            item.range_end = 100;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Remember last power state when powering on", control_type_value.droplist, "Mode", 7, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Don't remember, power on OFF"));
            item.options.Add(new KeyValuePair<int, string>(1, "Remember"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Timer function, automatically turn OFF after set time", control_type_value.droplist, "Mode", 8, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disalbed"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enabled"));
            device.ZwaveSettingItems.Add(item);

            // 1-65535 minutes in 2 bytes; 65535 minutes is about 45.5 days.
            item = new ZwaveSettingItem("Timer function, turn off after number of minutes (1-65535)", control_type_value.textbox, "Minutes", 9, 2);
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Enable/Disable button on unit", control_type_value.droplist, "Mode", 10, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "Disable Button"));
            item.options.Add(new KeyValuePair<int, string>(1, "Enable Button"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }
        /// <summary>
        /// Two sound profiles: primary (siren) items on 5, 1, 2 and 8, and secondary (chime) items
        /// on 6, 4, 3 and 9, with 7 choosing between them. The sound and volume tables are rebuilt
        /// for each profile.
        /// </summary>
        internal static ZwaveSettingsDevice DomeSirenSetting() {
            ZwaveSettingsDevice device = new ZwaveSettingsDevice {
                Title = "Dome Siren",
                manufacturer_id = 543,
                product_id = new List<int> {136},
                product_type = new List<int> {0x03},
                default_device_name_for_ui = "Dome Siren"
            };

            // Key 1 selects the primary profile and key 2 the chime profile.
            ZwaveSettingItem item = new ZwaveSettingItem("Operation mode, which sound to use (siren or chime)", control_type_value.droplist, "Level", 7, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Siren (primary sound)"));
            item.options.Add(new KeyValuePair<int, string>(2, "Chime (secondary sound"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Sound for siren when in siren mode (primary sound)", control_type_value.droplist, "Sound", 5, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Ding Dong"));
            item.options.Add(new KeyValuePair<int, string>(2, "Sound 2"));
            item.options.Add(new KeyValuePair<int, string>(3, "Westminster"));
            item.options.Add(new KeyValuePair<int, string>(4, "Ding Dong Ding Dong"));
            item.options.Add(new KeyValuePair<int, string>(5, "Sound 5"));
            item.options.Add(new KeyValuePair<int, string>(6, "Sound 6"));
            item.options.Add(new KeyValuePair<int, string>(7, "Siren"));
            item.options.Add(new KeyValuePair<int, string>(8, "Buzzer"));
            item.options.Add(new KeyValuePair<int, string>(9, "Beep Beep"));
            item.options.Add(new KeyValuePair<int, string>(10, "Beep"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Siren sound volume level (primary notification)", control_type_value.droplist, "Level", 1, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Low"));
            item.options.Add(new KeyValuePair<int, string>(2, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(3, "High"));
            device.ZwaveSettingItems.Add(item);

            // Keys 1-3 and 255; per the label, 255 sounds until the battery is depleted.
            item = new ZwaveSettingItem("Siren sound notification length (primary sound)", control_type_value.droplist, "Time", 2, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "30 Sec"));
            item.options.Add(new KeyValuePair<int, string>(2, "1 Minute"));
            item.options.Add(new KeyValuePair<int, string>(3, "5 Minutes"));
            item.options.Add(new KeyValuePair<int, string>(255, "Until battery is depleted"));
            device.ZwaveSettingItems.Add(item);

            // Reassigns the control kind already passed to the constructor, so the value stays
            // droplist.
            item = new ZwaveSettingItem("Flashing LED Ring for Siren (primary notification)", control_type_value.droplist, "Mode", 0x08, 1);
            item.control_type = control_type_value.droplist;
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "No Flash"));
            item.options.Add(new KeyValuePair<int, string>(1, "Flash"));
            device.ZwaveSettingItems.Add(item);

            // chime mode
            item = new ZwaveSettingItem("Sound for chime when in chime mode (secondary sound)", control_type_value.droplist, "Sound", 6, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Ding Dong"));
            item.options.Add(new KeyValuePair<int, string>(2, "Sound 2"));
            item.options.Add(new KeyValuePair<int, string>(3, "Westminster"));
            item.options.Add(new KeyValuePair<int, string>(4, "Ding Dong Ding Dong"));
            item.options.Add(new KeyValuePair<int, string>(5, "Sound 5"));
            item.options.Add(new KeyValuePair<int, string>(6, "Sound 6"));
            item.options.Add(new KeyValuePair<int, string>(7, "Siren"));
            item.options.Add(new KeyValuePair<int, string>(8, "Buzzer"));
            item.options.Add(new KeyValuePair<int, string>(9, "Beep Beep"));
            item.options.Add(new KeyValuePair<int, string>(10, "Beep"));
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Chime sound volume level (secondary notification)", control_type_value.droplist, "Level", 4, 1);
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(1, "Low"));
            item.options.Add(new KeyValuePair<int, string>(2, "Medium"));
            item.options.Add(new KeyValuePair<int, string>(3, "High"));
            device.ZwaveSettingItems.Add(item);

            // A range droplist from 0 to 255 in one byte: 0 is silence, 1-254 are cycle counts and
            // 255 never stops.
            item = new ZwaveSettingItem("Number of cycles chime will play (secondary notification) 0=silence 1-254=cylces 255=does not stop", control_type_value.droplist, "Cycles", 3, 1);
            item.droplist_range_type = droplist_range_options.range;
            item.range_start = 0;
            item.range_end = 255;
            device.ZwaveSettingItems.Add(item);

            item = new ZwaveSettingItem("Flashing LED Ring for Chime (seconday notification)", control_type_value.droplist, "Mode", 0x09, 1);
            item.control_type = control_type_value.droplist;
            item.droplist_range_type = droplist_range_options.options;
            item.options.Add(new KeyValuePair<int, string>(0, "No Flash"));
            item.options.Add(new KeyValuePair<int, string>(1, "Flash"));
            device.ZwaveSettingItems.Add(item);

            return device;
        }


    }
}
