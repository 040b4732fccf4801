/*
 * Maps a MyQ lamp onto one HomeSeer feature with values 0 and 1; the base class builds the feature
 * and sends polling updates and button presses here.
 */
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_HSMyQ.DeviceMappings
{
    /// <summary>A lamp: 0 off, 1 on, with Off/On buttons.</summary>
    public class LightMapping : DeviceMapping
    {
        public LightMapping(string serialNumber, string name) : base(serialNumber, name) { }

        protected override string FeatureType => "lamp";
        protected override string FeatureName => "Lamp";

        protected override void AddControlsAndGraphics(IHsController hs)
        {
            AddButton(hs, "Off", 0, EControlUse.Off);
            AddButton(hs, "On", 1, EControlUse.On);
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "off.gif", 0, "Off"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "on.gif", 1, "On"));
        }

        public override void UpdateFeatureValues(MyQNet.Device device)
        {
            // Any state other than "on", a missing state included, shows as 0.
            _controller.HS.UpdateFeatureValueByRef(HsFeatureRef, device.State?.LampState == "on" ? 1 : 0);
        }

        /// <summary>
        /// The value 1 turns the lamp on; any other value turns it off.
        /// </summary>
        protected override Task SendCommandAsync(double value) => _controller.MyQClient.SetLampStateAsync(SerialNumber, value == 1);
    }
}
