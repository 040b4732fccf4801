/*
 * Holds the list of per-device setting definitions.
 */
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Model.Devices.DeviceConfig
{
    public class ZwaveSettings
    {
        public List<ZwaveSettingsDevice> ZwaveSettingsDevices = new List<ZwaveSettingsDevice>();
    }
}
