/*
 * Maps a MyQ garage door onto one HomeSeer feature. The base class builds the feature and calls
 * AddControlsAndGraphics, polling passes the cloud's device to UpdateFeatureValues, and a button
 * press ends in SendCommandAsync. The feature value is the position of the cloud's state text in
 * States.
 */
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_HSMyQ.DeviceMappings
{
    /// <summary>A garage door: its state (-1 unknown, 0 closed, 1 open, 2 opening, 3 closing, 4 stopped) and Open/Close buttons.</summary>
    public class DoorMapping : DeviceMapping
    {
        /// <summary>
        /// The order sets the feature values, so it must match the values of the graphics added
        /// below.
        /// </summary>
        private static readonly string[] States = { "closed", "open", "opening", "closing", "stopped" };

        public DoorMapping(string serialNumber, string name) : base(serialNumber, name) { }

        protected override string FeatureType => "door";
        protected override string FeatureName => "Door";

        protected override void AddControlsAndGraphics(IHsController hs)
        {
            AddButton(hs, "Close", 0, EControlUse.Off);
            AddButton(hs, "Open", 1, EControlUse.On);
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "alarm.png", -1, "Unknown"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "garage-closed.png", 0, "Closed"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "garage-open.png", 1, "Open"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "garage-opening.png", 2, "Opening"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "garage-closing.png", 3, "Closing"));
            hs.AddStatusGraphicToFeature(HsFeatureRef, new StatusGraphic(ImagesStatusDir + "garage-stopped.png", 4, "Stopped"));
        }

        public override void UpdateFeatureValues(MyQNet.Device device)
        {
            // IndexOf compares the text exactly, so "opening" gives 2, while a null state or
            // unlisted text gives -1, the Unknown value.
            _controller.HS.UpdateFeatureValueByRef(HsFeatureRef, System.Array.IndexOf(States, device.State?.DoorState));
        }

        /// <summary>
        /// Only the value 1 opens the door; any other value, 0 from the Close button included,
        /// closes it.
        /// </summary>
        protected override Task SendCommandAsync(double value) => _controller.MyQClient.SetDoorStateAsync(SerialNumber, value == 1);
    }
}
