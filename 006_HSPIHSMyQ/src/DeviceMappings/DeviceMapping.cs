using System;
using System.Reflection;
using System.Threading.Tasks;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_HSMyQ.DeviceMappings
{
    /// <summary>
    /// One MyQ device paired with its HomeSeer device and its one feature. Both carry the MyQ
    /// serial number as "myq_id" extra data, so the device is found again after a restart and
    /// control events find their mapping.
    /// </summary>
    public abstract class DeviceMapping
    {
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        protected static Controller _controller = Controller.GetInstance();

        public string SerialNumber { get; }
        public string Name { get; }
        public int HsDeviceRef { get; private set; }
        protected int HsFeatureRef { get; private set; }

        protected DeviceMapping(string serialNumber, string name)
        {
            SerialNumber = serialNumber;
            Name = name;
        }

        protected abstract string FeatureType { get; }
        protected abstract string FeatureName { get; }

        /// <summary>Adds the feature's status controls and graphics.</summary>
        protected abstract void AddControlsAndGraphics(IHsController hs);

        public abstract void UpdateFeatureValues(MyQNet.Device device);

        /// <summary>Sends the command that the control event's value stands for.</summary>
        protected abstract Task SendCommandAsync(double value);

        /// <summary>
        /// Finds the HomeSeer device by serial number or creates it, then its feature. The controls
        /// are rebuilt when the feature has no version stamp yet, or when forced.
        /// </summary>
        public void CreateUpdateHsDevice(bool forceUpdate)
        {
            IHsController hs = _controller.HS;
            HsDeviceRef = hs.GetRefsByInterface(Controller.PLUGIN_ID, true).Find(r => Utils.GetExtraData(r, Controller.ExtraDataMyQIdKey) == SerialNumber);
            if (HsDeviceRef == 0)
            {
                PlugExtraData extraData = NewExtraData("root");
                extraData.AddNamed(Controller.ExtraDataVersionKey, Assembly.GetEntryAssembly().GetName().Version.ToString());
                HsDeviceRef = hs.CreateDevice(DeviceFactory.CreateDevice(Controller.PLUGIN_ID)
                    .WithName(Name)
                    .WithExtraData(extraData)
                    .PrepareForHs());
                Logger.LogInfo("Created HS Device {0} for {1}", HsDeviceRef, Name);
            }

            HsFeature feature = hs.GetDeviceWithFeaturesByRef(HsDeviceRef).Features.Find(f => Utils.GetExtraData(f, Controller.ExtraDataTypeKey) == FeatureType);
            HsFeatureRef = feature?.Ref ?? hs.CreateFeatureForDevice(FeatureFactory.CreateFeature(Controller.PLUGIN_ID)
                .OnDevice(HsDeviceRef)
                .WithName(FeatureName)
                .WithExtraData(NewExtraData(FeatureType))
                .PrepareForHs());

            if (Utils.GetDeviceVersion(HsFeatureRef) == null || forceUpdate)
            {
                hs.ClearStatusControlsByRef(HsFeatureRef);
                hs.ClearStatusGraphicsByRef(HsFeatureRef);
                AddControlsAndGraphics(hs);
                Utils.SetDeviceType(HsFeatureRef, EApiType.Feature, 0, 0);
                Utils.SetDeviceVersion(HsFeatureRef, Assembly.GetEntryAssembly().GetName().Version);
            }
        }

        private PlugExtraData NewExtraData(string type)
        {
            var extraData = new PlugExtraData();
            extraData.AddNamed(Controller.ExtraDataMyQIdKey, SerialNumber);
            extraData.AddNamed(Controller.ExtraDataTypeKey, type);
            return extraData;
        }

        protected void AddButton(IHsController hs, string label, double value, EControlUse use)
        {
            hs.AddStatusControlToFeature(HsFeatureRef, new StatusControl(EControlType.Button) { Label = label, TargetValue = value, ControlUse = use });
        }

        /// <summary>
        /// Runs on a worker task. The cloud changes a door's state over some seconds, so polling
        /// goes to high frequency and the next poll comes at once.
        /// </summary>
        public void ControlDevice(ControlEvent cc)
        {
            Task.Run(async () =>
            {
                try
                {
                    await SendCommandAsync(cc.ControlValue);
                    _controller.SetHighFrequencyPolling();
                    _controller.ForcePoll(500);
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogDebug(ex.ToString());
                }
            });
        }
    }
}
