/*
 * Lets a feature look up names and devices by reference and apply property-change dictionaries to
 * devices and features through its host.
 */
using HomeSeer.PluginSdk.Devices;
using System.Collections.Generic;

namespace HSPI_ZWaveGui.Features {
    public interface IAddDeviceHost {
        string GetNameByRef(int devOrFeatRef);

        HsDevice GetDeviceWithFeaturesByRef(int devRef);

        HsDevice UpdateDeviceByRef(int devRef, Dictionary<EProperty, object> changes);

        void UpdateFeatureByRef(int featRef, Dictionary<EProperty, object> changes);
    }
}
