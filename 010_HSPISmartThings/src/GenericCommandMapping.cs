/*
 * Maps HomeSeer control values to SmartThings commands for one component and capability, with
 * mappings added through the Add methods after construction. Exact values map to prebuilt
 * commands, and ranges map to a command whose single argument is the control value itself.
 * GetCommand checks ranges first, so a value covered by both a range and an exact entry uses the
 * range, and it returns null when nothing matches.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Controls;
using STApi;


namespace HSPI_SmartThings
{
    class GenericCommandMapping : ICommandMapping
    {
        class RangeCommand
        {
            public double StartRange { get; set; }

            public double EndRange { get; set; }

            public DeviceCommand Command { get; set; }

            public string ArgName { get; set; }

            public string ValueType { get; set; }

            /// <summary>
            /// Copies the stored template into a new command so each call gets its own argument
            /// list; with ValueType "integer" the value is truncated toward zero, so 42.9 is sent
            /// as 42.
            /// </summary>
            public DeviceCommand BuildDeviceCommand(double value)
            {
                var ret = new DeviceCommand();
                ret.Component = Command.Component;
                ret.Capability = Command.Capability;
                ret.Command = Command.Command;
                if (ValueType == "integer")
                {
                    ret.Arguments = new List<object> { (int)value };
                }
                else
                {
                    ret.Arguments = new List<object> { value };
                }
                return ret;
            }
        }

        private Dictionary<double, DeviceCommand> _singleValueCommands;

        private List<RangeCommand> _rangeCommands;
        
        private string _component;
        private string _capability;

        public GenericCommandMapping(string component, string capability)
        {
            _singleValueCommands = new Dictionary<double, DeviceCommand>();
            _rangeCommands = new List<RangeCommand>();
            _component = component;
            _capability = capability;
        }

        public void AddSingleValueCommand(double value, string command)
        {
            var cmd = new DeviceCommand();
            cmd.Component = _component;
            cmd.Capability = _capability;
            cmd.Command = command;
            // Dictionary.Add throws ArgumentException if the same value is registered twice.
            _singleValueCommands.Add(value, cmd);
        }

        public void AddSingleValueCommand(double value, string command, object arg)
        {
            var cmd = new DeviceCommand();
            cmd.Component = _component;
            cmd.Capability = _capability;
            cmd.Command = command;
            cmd.Arguments = new List<object> { arg };
            _singleValueCommands.Add(value, cmd);
        }

        public void AddRangeCommand(double startRange, double endRange, string command, string argName, string valueType)
        {
            var cmd = new DeviceCommand();
            cmd.Component = _component;
            cmd.Capability = _capability;
            cmd.Command = command;
            var rc = new RangeCommand
            {
                StartRange = startRange,
                EndRange = endRange,
                Command = cmd,
                ArgName = argName,
                ValueType = valueType
            };
            _rangeCommands.Add(rc);
        }

        public DeviceCommand GetCommand(ControlEvent cc)
        {
            // Bounds are inclusive, and Find returns the first matching range in the order added,
            // so overlapping ranges resolve to the earlier one.
            var rc = _rangeCommands.Find(map => cc.ControlValue >= map.StartRange && cc.ControlValue <= map.EndRange);
            if (rc != null)
                return rc.BuildDeviceCommand(cc.ControlValue);

            if (_singleValueCommands.ContainsKey(cc.ControlValue))
            {
                // The stored instance is returned as-is, so every call for this value shares the
                // same command object.
                return _singleValueCommands[cc.ControlValue];
            }
            return null;
        }
    }
}
