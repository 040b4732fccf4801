using HomeSeer.PluginSdk.Devices.Controls;
using STApi;

namespace HSPI_SmartThings
{
    /// <summary>
    /// Turns a control event on one feature into the SmartThings command it stands for; null when
    /// no command matches.
    /// </summary>
    interface ICommandMapping
    {
        DeviceCommand GetCommand(ControlEvent cc);
    }
}
