using System;

namespace HSPI_LIFX
{
    /// <summary>
    /// Represents a "child device" that is not tied to any applciation type.  These are the data objects
    /// that get serialized to/from the HSPI ini file.  
    /// 
    /// Storing all of the sync devices in a list allows the plugin to look up a the LIFX library information about the device
    /// based on an incoming control event from HomeSeer.  
    /// 
    /// You should store device data in a simple object with only the attributes you decide are needed to re-create the device
    /// everytime your plugin restarts.  
    /// 
    /// Data for syncing to HomeSeer Device and Feature objects should be in an application/solution specific class that can
    /// look up this device data, because the application/solution class knows how to convert device data into HomeSeer data. This
    /// is sometimes called an adapter.  
    /// </summary>
    [Serializable]
    public class DeviceMappingSerializable
    {
        /// <summary>
        /// Only the fields needed to rebuild a mapping after a restart are kept here. HsDeviceRef
        /// ties the entry back to its HomeSeer device.
        /// </summary>
        public string Label { get; set; }
        public string Host { get; set; }
        public uint Port { get; set; }
        public string MacAddress { get; set; }
        public string ProductName { get; set; }
        public int HsDeviceRef { get; set; }

        /// <summary>
        /// Copies the values from the mapping, so later changes to the mapping are not reflected in
        /// this object.
        /// </summary>
        internal static DeviceMappingSerializable FromDeviceMapping(DeviceMapping dev)
        {
            return new DeviceMappingSerializable
            {
                Host = dev.Host,
                Label = dev.Label,
                MacAddress = dev.MacAddress,
                Port = dev.Port,
                ProductName = dev.ProductName,
                HsDeviceRef = dev.HsDeviceRef,
            };
        }
    }
}
