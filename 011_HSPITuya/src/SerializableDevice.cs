/*
 * Flattens a cloud device into id, name and a selection flag for serialization; the flag reflects
 * the Controller's saved selection at conversion time.
 */
using System;
using TuyaApi;

namespace HSPI_Tuya
{
    [Serializable]
    public class SerializableDevice
    {
        public String Id { get; set; }
        public String Name { get; set; }
        public Boolean IsSelected { get; set; }

        public static SerializableDevice FromDevice(Device device)
        {
            return new SerializableDevice()
            {
                Id = device.DeviceId,
                Name = device.Name,
                IsSelected = Controller.GetInstance().IsDeviceSelected(device.DeviceId)
            };
        }
    }
}
