/*
 * Builds a SmartThings thermostat setpoint command for one component, choosing the cooling or
 * heating setpoint command from the flag given at construction and passing the control value
 * unchanged as its single argument.
 */
using System.Collections.Generic;
using STApi;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_SmartThings
{
    class ThermostatSetpointCommandMapping : ICommandMapping
    {
        private string _component;

        private bool _cooling;

        public ThermostatSetpointCommandMapping(string component, bool cooling)
        {
            _component = component;
            _cooling = cooling;
        }

        public DeviceCommand GetCommand(ControlEvent cc)
        {
            return new DeviceCommand()
            {
                Component = _component,
                Capability = "thermostat",
                Command = _cooling ? "setCoolingSetpoint" : "setHeatingSetpoint",
                Arguments = new List<object> { cc.ControlValue }
            };
        }
    }
}
