/*
 * Wraps a JsonRequest that describes a device configuration. The constructor checks that the
 * reference, name and both location keys are present, and the properties read those values from
 * the underlying key/value data.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWaveGui.Features
{
    /// <summary>
    /// Generic class for parsing/storing information about a configure device request
    /// </summary>
    public class ConfigureDeviceJsonRequest : JsonRequest
    {
        /// <summary>
        /// Protected so that derived request types can read the same keys.
        /// </summary>
        protected const string DeviceRefKey = "dev-ref";
        protected const string DeviceNameKey = "dev-name";
        protected const string DeviceLocation1Key = "dev-loc1";
        protected const string DeviceLocation2Key = "dev-loc2";

        /// <summary>
        /// Gets/sets the device refid
        /// </summary>
        public string DeviceRef
        {
            // Returns the stored string as it is. Private setters mean the value changes only
            // through the request data.
            get => Get(DeviceRefKey);
            private set => Put(DeviceRefKey, value);
        }

        /// <summary>
        /// Gets/sets the name
        /// </summary>
        public string DeviceName
        {
            get => Get(DeviceNameKey);
            private set => Put(DeviceNameKey, value);
        }

        /// <summary>
        /// Gets/sets the first device location
        /// </summary>
        public string DeviceLocation1
        {
            get => Get(DeviceLocation1Key);
            private set => Put(DeviceLocation1Key, value);
        }

        /// <summary>
        /// Gets/sets the second device location
        /// </summary>
        public string DeviceLocation2
        {
            get => Get(DeviceLocation2Key);
            private set => Put(DeviceLocation2Key, value);
        }

        /// <inheritdoc />
        /// <exception cref="KeyNotFoundException"></exception>
        public ConfigureDeviceJsonRequest(JsonRequest request) : base(request)
        {
            // Keys are checked in this order, and the first missing one throws with that key
            // named. A key that is present with an empty value passes.
            if (!request.Contains(DeviceRefKey))
                throw new KeyNotFoundException($"{DeviceRefKey} key not found in data");
            if (!request.Contains(DeviceNameKey))
                throw new KeyNotFoundException($"{DeviceNameKey} key not found in data");
            if (!request.Contains(DeviceLocation1Key))
                throw new KeyNotFoundException($"{DeviceLocation1Key} key not found in data");
            if (!request.Contains(DeviceLocation2Key))
                throw new KeyNotFoundException($"{DeviceLocation2Key} key not found in data");

        }
    }
}
