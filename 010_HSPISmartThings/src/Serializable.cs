/*
 * Turns SmartThings devices and scenes into plain objects holding id, display name and whether
 * that id is selected. The flag comes from the controller singleton's selection sets, so it
 * reflects the last saved selection or the INI values loaded in Init.
 */
using System;

namespace HSPI_SmartThings
{
    [Serializable]
    public class SerializableDevice
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public bool IsSelected { get; set; }

        public static SerializableDevice FromDevice(STApi.Device device)
        {
            return new SerializableDevice { Id = device.DeviceId, Name = device.Label, IsSelected = Controller.GetInstance().IsDeviceSelected(device.DeviceId) };
        }
    }

    [Serializable]
    public class SerializableScene
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public bool IsSelected { get; set; }

        public static SerializableScene FromSceneSummary(STApi.SceneSummary scene)
        {
            return new SerializableScene { Id = scene.SceneId, Name = scene.SceneName, IsSelected = Controller.GetInstance().IsSceneSelected(scene.SceneId) };
        }
    }
}
