/*
 * Describes one Z-Wave configuration parameter of a device and turns it into a HomeSeer JUI view.
 * TryGetJuiView looks up the parameter's current value and builds a base id from the parameter and
 * device identifiers. ToJuiView then picks the view from control_type. A droplist becomes a
 * drop-down built from a numeric range or an explicit option list. A checkbox or textbox becomes a
 * numeric input, and a header becomes a label.
 */
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using System;
using System.Collections.Generic;
using System.Linq;

namespace HSPI_ZWaveGui.Model.Devices.DeviceConfig
{
    public class ZwaveSettingItem
    {
        public string description;
        public control_type_value control_type;
        public string control_label = ""; //if you want a different label beside the control that the description
        public int parameter_number;
        public int textbox_size = 6;
        public int number_of_bytes = 1; //used to determine what the largest value can be (if not specified in droplist_range_options or range_end)
        public droplist_range_options droplist_range_type;
        public int range_start; //for a range_type, determines the lowest number in the range - inclusive
        public int range_end;  //for a range_type, determines the highest number in the range - inclusive
        /// <summary>
        /// Value and label pairs used when droplist_range_type is options; the list order is the
        /// order in which the options are shown.
        /// </summary>
        public List<KeyValuePair<int, string>> options = new List<KeyValuePair<int, string>>();
        public string version_range = "";

        public ZwaveSettingItem(string _description, control_type_value _control_type, string _control_label, int _parameter_number, int _number_of_bytes)
        {
            description = _description;
            control_type = _control_type;
            control_label = _control_label;
            parameter_number = _parameter_number;
            number_of_bytes = _number_of_bytes;
        }

        public bool TryGetJuiView(ParmValuesList parmValues, ZwaveSettingsDevice zws, out AbstractView outView)
        {
            int currentVal = 0;
            // The current value defaults to 0 when no value list is given or when the list has no
            // entry keyed by the parameter number as text.
            if (parmValues != null && parmValues.parm_values.ContainsKey(parameter_number.ToString()))
            {
                currentVal = parmValues.parm_values[parameter_number.ToString()];
            }

            // The id joins the parameter number, the manufacturer, the first product id and
            // product type entries, and the byte count. ToJuiView appends the parameter number
            // again, so parameter 3 with 1 byte yields an id that starts with 3- and ends with
            // -1-3.
            var baseId = $"{parameter_number}-{zws.manufacturer_id}-{zws.product_id[0]}-{zws.product_type[0]}-{number_of_bytes}";

            outView = ToJuiView(baseId, currentVal);
            // Always returns true; problems in ToJuiView come out as exceptions, not as false.
            return true;
        }

        public AbstractView ToJuiView(string baseId, int currentVal)
        {
            switch (control_type)
            {
                case control_type_value.droplist:
                    switch (droplist_range_type)
                    {
                        case droplist_range_options.range:
                            {
                                var optionsDictionary = new Dictionary<string, string>();
                                // selected is a zero-based index into the generated list. With
                                // range_start 1, range_end 5 and currentVal 3, the list is 1 to 5
                                // and selected is 2. A value outside the range leaves -1, and
                                // range_start above range_end gives an empty list.
                                var selected = -1;
                                for (int i = range_start; i <= range_end; i++)
                                {
                                    optionsDictionary.Add(i.ToString(), i.ToString());
                                    if (i == currentVal) selected = i - range_start;
                                }
                                return new SelectListView($"{baseId}-{parameter_number}", description, optionsDictionary.Values.ToList(), optionsDictionary.Keys.ToList(), ESelectListType.DropDownList, selected);
                            }
                        case droplist_range_options.options:
                            {
                                if (options == null)
                                {
                                    return new LabelView($"{baseId}-{parameter_number}", description, "No available options");
                                }
                                var optionsDictionary = new Dictionary<string, string>();
                                var selected = -1;
                                var i = 0;
                                foreach (var option in options)
                                {
                                    // A repeated option key makes Dictionary.Add throw
                                    // ArgumentException.
                                    optionsDictionary.Add(option.Key.ToString(), option.Value);
                                    // Matching is by key, not position: with options (0, Off) and
                                    // (255, On) and currentVal 255, selected is 1.
                                    if (option.Key == currentVal) selected = i;
                                    ++i;
                                }
                                return new SelectListView($"{baseId}-{parameter_number}", description, optionsDictionary.Values.ToList(), optionsDictionary.Keys.ToList(), ESelectListType.DropDownList, selected);
                            }
                    }
                    // Reached for any droplist_range_type other than range or options.
                    throw new Exception("Invalid drop list type");

                case control_type_value.checkbox:
                // Checkboxes are also shown as number inputs holding the raw parameter value.
                case control_type_value.textbox:
                    var inputView = new InputView($"{baseId}-{parameter_number}", description, EInputType.Number);
                    inputView.Value = currentVal.ToString();
                    return inputView;
                case control_type_value.header:
                    return new LabelView($"{baseId}-{parameter_number}", description);
            }

            throw new Exception("Invalid control type");
        }
    }
}
