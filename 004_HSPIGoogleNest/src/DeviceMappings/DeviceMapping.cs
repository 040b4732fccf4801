/*
 * Links one Google Nest device, as returned by the Smart Device Management API, to a HomeSeer root
 * device and its features. CreateUpdateHsDevice finds an existing HomeSeer device by its "nest_id"
 * extra data or creates one, then calls the overridable CreateUpdateHsFeatures, which in this
 * class adds or refreshes a connection status feature. UpdateFeatureValues then stores the newest
 * Nest device object and writes its connectivity state into that feature. It has an effect only
 * after the feature reference has been set by the create step. Name, Room and Structure are
 * recomputed from the current Nest data on every access and fall back to fixed text when the data
 * is missing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.Reflection;

using Google.Apis.SmartDeviceManagement.v1.Data;

using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.Jui.Types;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HSPI_GoogleNest.DeviceMappings
{
    internal class DeviceMapping
    {
        /// <summary>
        /// Shared by every instance; _hs is read from the controller once, during static
        /// initialization.
        /// </summary>
        protected static Controller _controller = Controller.GetInstance();
        protected static IHsController _hs = _controller.HS;
        protected const string ImagesStatusDir = "images/HomeSeer/status/";
        private const string CONNECTIVITY_TRAIT = "sdm.devices.traits.Connectivity";
        private const string INFO_TRAIT = "sdm.devices.traits.Info";

        /// <summary>
        /// Replaced on each UpdateFeatureValues call, so Name, Room and Structure always reflect
        /// the latest Nest data held here.
        /// </summary>
        protected GoogleHomeEnterpriseSdmV1Device _nestDevice;
        protected int _hsDeviceRef;
        /// <summary>
        /// Stays 0 until CreateUpdateConnectionStatusFeature runs; UpdateFeatureValues skips its
        /// write while it is 0.
        /// </summary>
        protected int _hsConnectionStatusFeatureRef;
        protected EDeviceType _deviceType;
        public string Name => GetName();
        public string Room => GetRoom();
        public string Structure => GetStructure();
        /// <summary>
        /// With no Nest data at all this gives "Unknown Home Unknown Room Nest Device".
        /// </summary>
        public string FullName => Structure + " " + Room + " " + Name;

        /// <summary>
        /// Subclasses override this to supply a fallback name when the Info trait has no usable
        /// customName.
        /// </summary>
        protected virtual string DefaultName => "Nest Device";
        public string Id => _nestDevice.Name;
        public int DeviceRef => _hsDeviceRef;

        public DeviceMapping(GoogleHomeEnterpriseSdmV1Device nestDevice)
        {
            _nestDevice = nestDevice;
            _hsDeviceRef = 0;
            _hsConnectionStatusFeatureRef = 0;
            _deviceType = EDeviceType.Generic;
        }

        public bool CreateUpdateHsDevice(bool forceUpdate)
        {
            bool createdNewDevice = false;

            List<int> hsDeviceRefs = _hs.GetRefsByInterface("GoogleNest", true);
            // Matches an existing root device by the Nest resource name stored in its extra data,
            // so a device seen before is reused rather than duplicated; Find yields 0 when nothing
            // matches.
            _hsDeviceRef = hsDeviceRefs.Find(r => Utils.GetExtraData(r, "nest_id") == Id);
            if (_hsDeviceRef == 0)
            {
                PlugExtraData extraData = new PlugExtraData();
                extraData.AddNamed("nest_id", Id);
                extraData.AddNamed("type","root");
                // Records the running assembly version on the new device.
                extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

                NewDeviceData newDevice = DeviceFactory.CreateDevice("GoogleNest")
                                                       .WithName(Name).WithLocation(Room)
                                                       .WithLocation2(Structure)
                                                       .AsType(_deviceType, 0)
                                                       .WithExtraData(extraData)
                                                       .PrepareForHs();
                _hsDeviceRef = _hs.CreateDevice(newDevice);
                createdNewDevice = true;

                Logger.LogInfo("Created HS Device {0} for {1}", _hsDeviceRef, FullName);
            }
            // Runs for new and existing devices alike, so features are checked on every call.
            CreateUpdateHsFeatures(forceUpdate);

            return createdNewDevice;
        }

        protected virtual void CreateUpdateHsFeatures(bool forceUpdate)
        {
            // Features are loaded with the device so that subclasses and the connection status
            // step can find existing ones by their "type" extra data; if the load fails, no
            // feature is created.
            HsDevice hsDevice = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
            if (hsDevice == null)
            {
                Logger.LogError(string.Format("Cannot load device #{0}", _hsDeviceRef));
                return;
            }

            CreateUpdateConnectionStatusFeature(hsDevice, forceUpdate);
        }

        protected void CreateUpdateConnectionStatusFeature(HsDevice dev, bool forceUpdate)
        {
            //Connection Status Feature
            HsFeature connectionStatusFeature = dev.Features.Find(f => Utils.GetExtraData(f, "type") == "connection_status");
            // Holds the reference of either the newly created feature or the existing one.
            int ref_connection_status = 0;
            if(connectionStatusFeature == null)
            {
                ref_connection_status = CreateFeature("connection_status", "Connection Status", 0);
            } else
            {
                ref_connection_status = connectionStatusFeature.Ref;
            }
            // A missing stored version counts as outdated, so a freshly created feature always
            // gets its graphics and type set below.
            var deviceVersion = Utils.GetDeviceVersion(ref_connection_status);
            //if version is older than current or an update is forced, clear out all graphics, controls, etc
            if ((deviceVersion == null || deviceVersion < Assembly.GetEntryAssembly().GetName().Version) || forceUpdate)
            {
                //Clear out features
                _hs.ClearStatusControlsByRef(ref_connection_status);
                // Clearing first keeps the graphics from being added twice when an outdated
                // feature is rebuilt.
                _hs.ClearStatusGraphicsByRef(ref_connection_status);

                //Add status graphics
                StatusGraphic statusGraphic = new StatusGraphic(ImagesStatusDir + "alarm.png", 0, "Offline");
                // Value 0 shows Offline and 1 shows Online, the same values UpdateFeatureValues
                // writes.
                _hs.AddStatusGraphicToFeature(ref_connection_status, statusGraphic);
                statusGraphic = new StatusGraphic(ImagesStatusDir + "ok.png", 1, "Online");
                _hs.AddStatusGraphicToFeature(ref_connection_status, statusGraphic);

                Utils.SetDeviceType(ref_connection_status, EApiType.Sensor, 0, 0);
                // Stamping the current version means later calls skip this block unless
                // forceUpdate is true or the assembly version rises.
                Utils.SetDeviceVersion(ref_connection_status, Assembly.GetEntryAssembly().GetName().Version);
            }
            // Saved so that UpdateFeatureValues knows which feature to write to.
            _hsConnectionStatusFeatureRef = ref_connection_status;
        }

        //Returns HomeSeer feature reference
        protected int CreateFeature(string featType, string featName, double defaultValue = 0)
        {
            //create extra data
            PlugExtraData extraData = new PlugExtraData();
            // The nest_id and type tags are what later lookups match on, for example the
            // connection_status search; _hsDeviceRef must already be set because the feature is
            // attached to it.
            extraData.AddNamed("nest_id", Id);
            extraData.AddNamed("type", featType);

            NewFeatureData newFeature = FeatureFactory.CreateFeature("GoogleNest", _hsDeviceRef)
                .WithName(featName).WithLocation(Room)
                .WithLocation2(Structure)
                .WithExtraData(extraData)
                .WithMiscFlags(EMiscFlag.NoLog)
                .WithDefaultValue(defaultValue)
                .PrepareForHs();
            int featureRef = _hs.CreateFeatureForDevice(newFeature);
            Logger.LogInfo("Created " + featName + " HS Feature for " + FullName);
            return featureRef;
        }

        public virtual void UpdateFeatureValues(GoogleHomeEnterpriseSdmV1Device nestDevice)
        {
            // A null update is ignored and the previously stored device data is kept.
            if (nestDevice == null) return;
            
            _nestDevice = nestDevice;
            
            // Nothing is written if the feature does not exist yet or the device reports no
            // Connectivity trait.
            if ((_hsConnectionStatusFeatureRef > 0) && nestDevice.Traits.ContainsKey(CONNECTIVITY_TRAIT))
            {
                Newtonsoft.Json.Linq.JObject conInfo = (Newtonsoft.Json.Linq.JObject)nestDevice.Traits[CONNECTIVITY_TRAIT];
                if (conInfo.ContainsKey("status"))
                {
                    string status = (string)conInfo["status"];
                    // Only the exact text "ONLINE" maps to 1; any other status, including a
                    // missing or differently cased one, maps to 0.
                    _hs.UpdateFeatureValueByRef(_hsConnectionStatusFeatureRef, status == "ONLINE" ? 1 : 0);
                }
            }
        }

        /// <summary>
        /// Does nothing in the base class; subclasses override it to act on control events.
        /// </summary>
        public virtual void ControlDevices(List<ControlEvent> controlEvents)
        {
            
        }

        private string GetName()
        {
            string name = "";
            if (_nestDevice != null && _nestDevice.Traits.ContainsKey(INFO_TRAIT))
            {
                Newtonsoft.Json.Linq.JObject info = (Newtonsoft.Json.Linq.JObject)_nestDevice.Traits[INFO_TRAIT];
                if (info.ContainsKey("customName"))
                {
                    // If customName is empty or whitespace, DefaultName is returned instead.
                    name = (string)info["customName"];
                }
            }
            if(!string.IsNullOrWhiteSpace(name))
            {
                return name;
            }
            return DefaultName;
        }

        private string GetRoom()
        {
            string room = "";
            if (_nestDevice?.ParentRelations != null && _nestDevice.ParentRelations.Count > 0)
            {
                // Only the first parent relation is used, both here and in GetStructure.
                room = _nestDevice.ParentRelations[0].DisplayName;
            }
            if (!string.IsNullOrWhiteSpace(room))
            {
                return room;
            }
            return "Unknown Room";
        }

        private string GetStructure()
        {
            string structure = "";
            if (_nestDevice?.ParentRelations != null && _nestDevice.ParentRelations.Count > 0)
            {
                string structureId = _nestDevice.ParentRelations[0].Parent;
                // A parent such as "a/structures/b/rooms/c" is cut to "a/structures/b"; a match at
                // index 0 is not cut, because the check is index > 0.
                int index = structureId.IndexOf("/rooms/");
                if (index > 0)
                {
                    structureId = structureId.Substring(0, index);
                }
                // The structure's display name comes from the controller; an empty result falls
                // back to "Unknown Home".
                structure = _controller.GetStructureName(structureId);
            }
            if (!string.IsNullOrWhiteSpace(structure))
            {
                return structure;
            }
            return "Unknown Home";
        }

        public void DeleteDevices()
        {
            try
            {
                Logger.LogInfo("Deleting HS device and features for " + FullName);
                // Any exception is logged, with the message at error level and the full details at
                // debug level, and is not rethrown.
                _hs.DeleteDevice(_hsDeviceRef);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }
    }
}
