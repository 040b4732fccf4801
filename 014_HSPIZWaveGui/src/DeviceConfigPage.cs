using System;
using System.Collections.Generic;
using System.Linq;
using HSPI_ZWaveGui.Model.Data;
using HSPI_ZWaveGui.Model.Data.Api;
using HSPI_ZWaveGui.Model.Devices.DeviceConfig;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;

namespace HSPI_ZWaveGui
{
    /// <summary>
    /// Builds the JUI device settings page and sends edited parameter values back to the device.
    /// Pages are cached per device ref so later change events can be matched against them.
    /// </summary>
    public class DeviceConfigPage
    {
        public const string DeviceConfigPageId = "zwave-dev-config";
        public const string DeviceConfigPageName = "Z-Wave Device Config";
        public const string ErrorLabelId = "zwave-dev-config.error-lbl";
        public const string ConfigSpecificParamsViewGroupId = "zwave-dev-config.specific-params";
        public const string ConfigGenericParamsViewGroupId = "zwave-dev-config.generic-params";
        
        private readonly IHsController _homeSeerSystem;
        private ZwaveSettings _zwaveSettingsAll;
        private ZwaveDeviceConfigManager _zwaveDeviceConfigManager;
        
        private IZWaveDeviceConfigApi ZWaveDeviceConfigService => ZWaveDataService.GetInstance().ZWaveDeviceConfigService;
        
        /// <summary>
        /// Filled only by GetJuiDeviceConfigPage; OnDeviceConfigChange needs an entry for the same
        /// ref or it fails and returns false.
        /// </summary>
        private Dictionary<int,Page> _cachedPages = new Dictionary<int, Page>();

        public DeviceConfigPage(IHsController homeSeerSystem)
        {
            _homeSeerSystem = homeSeerSystem;
            
            _zwaveSettingsAll = new ZwaveSettings();
            _zwaveDeviceConfigManager = new ZwaveDeviceConfigManager(homeSeerSystem);
            GenerateZwaveDeviceSettings();
        }
        
        public bool HasJuiDeviceConfigPage(int deviceRef)
        {
            return (string)_homeSeerSystem.GetPropertyByRef(deviceRef, EProperty.Interface) == @"Z-Wave";
        }
        
        /// <summary>
        /// Always returns page JSON; failures show up as a label on the page rather than as an
        /// exception.
        /// </summary>
        public string GetJuiDeviceConfigPage(int deviceRef)
        {
            var builder = PageFactory.CreateDeviceConfigPage(DeviceConfigPageId, DeviceConfigPageName);
            
            // Make sure it is a Z-Wave device in the PlugInServerNode interface
            var zwaveDeviceInterfaceName = (string)_homeSeerSystem.GetPropertyByRef(deviceRef, EProperty.Interface);
            if (zwaveDeviceInterfaceName != @"Z-Wave")
            {
                builder.WithLabel("zwave-dev-config.error-message", "Device is not a Z-Wave device");
                return builder.Page.ToJsonString();
            }
            
            // Get data from plug extra data.  This is what we use to identify the parameters to query
            // and then what we use to send commands afterwards.
            
            /*
             * excerpt from PlugExtraData example:
             * 
             * 	"homeid" : "34238211",
	            "node_id" : "19",
	            "class_list" : "",
	            "classvalue_list" : "37,50,114,133,134",
	            "groupcount" : "2",
	            "node_plus_type" : "0",
	            "node_role_type" : "0",
	            "node_version_app" : "34.0",
	            "node_version_hw" : "4",
	            "node_version_lib" : "3",
	            "node_version_protocol" : "4.61",
	            "maxassocgroups" : "2",
	            "manufacturer_desc" : "Everspring Industry CO."*
	            "manufacturer_id" : 271,
	            "manufacturer_prod_id" : 4,
	            "manufacturer_prod_type" : 3,
            */
            
            int manufacturerId;
            int productId;
            int productType;
            float nodeVersionApp;
            byte nodeId;
            string homeId;
            ParmValuesList parmValuesList = null;
            
            try
            {
                var zwaveDevicePlugExtraData = (PlugExtraData) _homeSeerSystem.GetPropertyByRef(deviceRef, EProperty.PlugExtraData);
                // Values may arrive wrapped in quotes or backslashes, so those are stripped before
                // parsing.
                manufacturerId = Convert.ToInt32(zwaveDevicePlugExtraData["manufacturer_id"].Trim(new []{'"', '\\'}));
                // ToUInt16 rejects negatives and values above 65535 with OverflowException, which
                // the general catch turns into an error label.
                productId = Convert.ToUInt16(zwaveDevicePlugExtraData["manufacturer_prod_id"].Trim(new[] { '"', '\\' }));
                productType = Convert.ToUInt16(zwaveDevicePlugExtraData["manufacturer_prod_type"].Trim(new[] { '"', '\\' }));
                // Parsed with the current culture, so "34.0" depends on the decimal separator in
                // use.
                nodeVersionApp = Convert.ToSingle(zwaveDevicePlugExtraData["node_version_app"].Trim(new[] { '"', '\\' }));
                // node_id is not trimmed; a quoted value here throws FormatException, caught
                // below.
                nodeId = Convert.ToByte(zwaveDevicePlugExtraData["node_id"]);
                homeId = zwaveDevicePlugExtraData["homeid"];
            }
            catch (KeyNotFoundException)
            {
                Console.WriteLine(@"Manufacturer information, node version, or node id not found");
                builder.WithLabel("zwave-dev-config.error-message-get-device-data", "Manufacturer information, node version, or node id not found");
                return builder.Page.ToJsonString();
            }
            catch (Exception e)
            {
                Console.WriteLine(@"Failed to pull Manufacturer information, node version or node id from PlugExtraData");
                Console.WriteLine(e.Message);
                builder.WithLabel("zwave-dev-config.error-message-get-device-data", "Failed to pull Manufacturer information, node version or node id from PlugExtraData");
                return builder.Page.ToJsonString();
            }
            
            // Refresh the device parameter values to make sure they are up-to-date in the DB
            var refreshParamValuesResults = ZWaveDeviceConfigService.RefreshDeviceParameterValues(homeId, nodeId).Result; 
            if (!string.IsNullOrEmpty(refreshParamValuesResults))
            {
                Console.WriteLine(refreshParamValuesResults);
                builder.WithLabel("zwave-dev-config.error-message-refresh-params", refreshParamValuesResults);
                return builder.Page.ToJsonString();
            }
            
            // Get all the saved param and values for this device out of settings 
            _zwaveDeviceConfigManager.LoadParmWrites();
            // Node keys in the file are the decimal node id, e.g. node 19 is "19".
            if (_zwaveDeviceConfigManager.ContainsNode(nodeId.ToString()))
            {
                parmValuesList = _zwaveDeviceConfigManager.GetNodeParamsByKey(nodeId.ToString());
            }

            // A failure while building views still returns the page, with an error label added
            // after whatever views were added before the failure.
            try
            {
                // Add settings specific to the device (Manufacturer, Product, Product Type)
                foreach (var view in BuildManufacturerSettingsJuiViews(manufacturerId, productId, productType, nodeVersionApp, parmValuesList))
                {
                    builder.WithView(view);
                }
                    
                // Add settings that should work with any device (Command Class 112 configuration)
                foreach (var view in BuildNonSpecificSettingsJuiViews(homeId, nodeId))
                {
                    builder.WithView(view);
                }
            }
            catch (Exception e)
            {
                builder.WithLabel("zwave-dev-config.error-message-build-ui", string.Format("Exception building Z-Wave device Settings UI for device ref={0} , Ex={1}", deviceRef, e.Message));
                Console.WriteLine($"Exception getting Z-Wave device Settings UI for device ref={deviceRef} , Ex={e.Message}");
            }

            // Preserve a copy of the initial page in case of onconfigchange event
            _cachedPages[deviceRef] = builder.Page;

            return builder.Page.ToJsonString();
        }
        
        /// <summary>
        /// Returns true if at least one parameter write reported Success or Queued. A failure on
        /// one view is logged and the loop moves on to the next view.
        /// </summary>
        public bool OnDeviceConfigChange(Page updatedPage, int deviceRef)
        {
            // Make sure it is a Z-Wave device in the PlugInServerNode interface
            var zwaveDeviceInterfaceName = (string)_homeSeerSystem.GetPropertyByRef(deviceRef, EProperty.Interface);
            if (zwaveDeviceInterfaceName != @"Z-Wave")
            {
                return false;
            }
            
            bool configChanged = false;
            
            // Get data from plug extra data.  This is what we use to identify the parameters to query
            // and then what we use to send commands afterwards.
            
            byte nodeId;
            string homeId;
            
            try
            {
                var zwaveDevicePlugExtraData = (PlugExtraData)_homeSeerSystem.GetPropertyByRef(deviceRef, EProperty.PlugExtraData);
                nodeId = Convert.ToByte(zwaveDevicePlugExtraData["node_id"]);
                homeId = zwaveDevicePlugExtraData["homeid"];
            }
            catch (KeyNotFoundException)
            {
                Console.WriteLine(@"Node ID or Home ID not found");
                return false;
            }
            catch (Exception e)
            {
                Console.WriteLine(@"Failed to pull Node ID or Home ID  from PlugExtraData");
                Console.WriteLine(e.Message);
                return false;
            }

            try
            {
                // Retrieve the cached Page object created in the initial call to GetJuiDeviceConfigPage()
                var cachedPage = _cachedPages[deviceRef];
                
                // Flag to make sure all changes to the generic configuration are only handled once
                var handledGenericConfigChanges = false;
                
                foreach (var view in updatedPage.Views)
                {
                    try
                    {
                        // Make sure our cached page has the view
                        if (!cachedPage.ContainsViewWithId(view.Id))
                        {
                            throw new KeyNotFoundException(@"No view with the ID of " + view.Id + @" exists on page " + cachedPage.Id);
                        }
                        
                        // Update JUI with view state
                        cachedPage.UpdateViewById(view);

                        int valueToSend;
                        byte param;
                        byte size;
                        
                        // Any changed generic field triggers one write built from all three
                        // generic views, so editing both value and size sends only one command.
                        if (view.Id.EndsWith("_GENERIC"))
                        {
                            if (handledGenericConfigChanges)
                            {
                                continue;
                            }
                            
                            // get the param and values
                            var paramView = updatedPage.GetViewById(@"parm_GENERIC");
                            var valueView = updatedPage.GetViewById(@"value_GENERIC");
                            var sizeView = updatedPage.GetViewById(@"size_GENERIC");

                            valueToSend = Convert.ToInt32(valueView.GetStringValue());
                            param = Convert.ToByte(paramView.GetStringValue());
                            cachedPage.UpdateViewById(sizeView);
                            // Size is the option key ("1", "2" or "4"), not the label shown.
                            size = Convert.ToByte(((SelectListView) cachedPage.GetViewById(sizeView.Id)).GetSelectedOptionKey());
                            
                            handledGenericConfigChanges = true;
                        }
                        else
                        {
                            // Device-specific view ids are expected to have six dash-separated
                            // parts, with the size in part 4 and the parameter number in part 5;
                            // any other shape is skipped without sending.
                            var viewIdArray = view.Id.Split('-');
                        
                            // Parse the view object to determine the parameter and value size
                            if (view is SelectListView)
                            {
                                valueToSend = Convert.ToInt32(((SelectListView) cachedPage.GetViewById(view.Id)).GetSelectedOptionKey());
                            }
                            else
                            {
                                valueToSend = Convert.ToInt32(view.GetStringValue());
                            }

                            if (viewIdArray.Length == 6)
                            {
                                // Convert.ToByte limits the parameter number to 0..255 and throws
                                // otherwise.
                                param = Convert.ToByte(viewIdArray[5]);
                                size = Convert.ToByte(viewIdArray[4]);
                            }
                            else
                            {
                                continue;
                            }
                        }
                        
                        var result = ZWaveDeviceConfigService.SetDeviceParameterValue(homeId, nodeId, param, size, valueToSend).Result;

                        if (result == @"Success" || result == @"Queued")
                        {
                            configChanged = true;
                        }
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine(@"Failed to set device parameter value " + view.Id + @": " + e.Message);
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(@"Exception in OnDeviceConfigChange: " + e.Message);
                return false;
            }

            return configChanged;
        }
        
        
        /// <summary>
        /// Identifies the manufacturer/product/product type and returns the device-specific parameters.  Will return
        /// empty list if device parameters not found.
        /// </summary>
        /// <param name="manufacturerId">The manufacturer identifier.</param>
        /// <param name="productId">The product identifier.</param>
        /// <param name="productType">Type of the product.</param>
        /// <param name="nodeVersionApp">The node version application.</param>
        /// <param name="parmValues">The parm values.</param>
        /// <returns></returns>
        private List<AbstractView> BuildManufacturerSettingsJuiViews(int manufacturerId, int productId, int productType, float nodeVersionApp, ParmValuesList parmValues)
        {
            var views = new List<AbstractView>();
            
            if (_zwaveSettingsAll == null || _zwaveSettingsAll.ZwaveSettingsDevices == null)
            {
                return views;
            }
            
            var viewGroup = new ViewGroup(ConfigSpecificParamsViewGroupId, "Device Specific Configuration Parameters");
            
            foreach (var zwaveSettingsDevice in _zwaveSettingsAll.ZwaveSettingsDevices)
            {
                // Find if the manufacturer and product ids have device specific settings saved
                if (manufacturerId == zwaveSettingsDevice.manufacturer_id && zwaveSettingsDevice.product_id.Contains(productId) && zwaveSettingsDevice.product_type.Contains(productType))
                {
                    if (zwaveSettingsDevice.ZwaveSettingItems != null)
                    {
                        // Identify any settings that are version range specific - we don't want to display
                        // settings that don't exist for a specific device firmware version
                        foreach (var configParm in zwaveSettingsDevice.ZwaveSettingItems)
                        {
                            // version_range like "1.2-3.4" is inclusive on both ends; an empty
                            // range or one without "-" shows the parameter for every firmware.
                            if (!string.IsNullOrEmpty(configParm.version_range) && configParm.version_range.Contains("-"))
                            {
                                try
                                {
                                    // It is a range - make a list of the 2 values
                                    var rangeValues = configParm.version_range.Split('-');
                                    var loVersionRange = Convert.ToSingle(rangeValues[0]);
                                    var hiVersionRange = Convert.ToSingle(rangeValues[1]);

                                    if (nodeVersionApp < loVersionRange || nodeVersionApp > hiVersionRange)
                                    {
                                        // If out of range - skip this parameter setting
                                        continue;
                                    }
                                }
                                catch (Exception)
                                {
                                    // We don't want to break out of parameter calculations - just because one of them is malformed
                                }
                            }
                            
                            // Now get the UI
                            AbstractView view = null;
                            // parmValues may be null when nothing was saved for this node.
                            if (configParm.TryGetJuiView(parmValues, zwaveSettingsDevice, out view) && view != null)
                            {
                                viewGroup.AddView(view);
                            }
                        }
                    }
                }
            }

            // Just in case the device doesn't have any - provide a reason
            if (viewGroup.ViewCount == 0)
            {
                viewGroup.AddView(new LabelView("zwave-dev-config.config.empty", "No device specific configuration parameters were found."));
            }

            // Add the view group that holds all the device-specific configuration
            views.Add(viewGroup);

            return views;
        }

        /// <summary>
        /// Builds the non-specific settings JUI views - usually those that encompass a single command class
        /// </summary>
        /// <param name="homeId">The home identifier.</param>
        /// <param name="nodeId">The node identifier.</param>
        /// <returns></returns>
        private List<AbstractView> BuildNonSpecificSettingsJuiViews(string homeId, byte nodeId)
        {
            var views = new List<AbstractView>();

            // 0x70 is 112, the Configuration command class; without it no generic section is
            // added.
            var supportsCommandClass112 = ZWaveDeviceConfigService.DeviceSupportsCommandClass(homeId, nodeId, 0x70).Result;
            
            if (supportsCommandClass112)
            {
                // Build JUI Generic view
                var viewGroup = new ViewGroup(ConfigGenericParamsViewGroupId, "Generic Configuration Parameters");
                viewGroup.AddView(new LabelView("zwave-dev-config.generic-params.help", "Use the following settings to manually configure device parameters.  Consult the device documentation for instructions."));
               
                // Build our select list values
                var paramList = new List<string>();
                // One entry for every parameter number a byte can carry, 0 through 255.
                for (int i = 0; i <= 255; i++)
                {
                    paramList.Add(i.ToString());
                }
                
                // Add our select list
                viewGroup.AddView(new SelectListView("parm_GENERIC", "Parameter Number", paramList, ESelectListType.DropDown, -1));
                
                // Add our value input
                viewGroup.AddView(new InputView("value_GENERIC", "Value (Decimal)", EInputType.Decimal));
                
                // Build our select list values
                var sizeValues = new Dictionary<string, string>();
                sizeValues.Add("1", "1 Byte");
                sizeValues.Add("2", "2 Byte");
                sizeValues.Add("4", "4 Byte");
                
                // Add our select list
                viewGroup.AddView(new SelectListView("size_GENERIC", "Value Size", sizeValues.Values.ToList(), sizeValues.Keys.ToList(), ESelectListType.DropDown, -1));
                
                views.Add(viewGroup);
            }
            
            return views;
        }
        
        /// <summary>
        /// Generates all zwave device settings for use in dynamic UI generation
        /// </summary>
        private void GenerateZwaveDeviceSettings()
        {
            // Everspring SIR14
            try
            {
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.EverspringSoundSirenSetting());

                //Aeon Trisensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.AeonTrisensorSetting());

                //AEOTEC ZW116 Nano switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.AeonZw116NanoSwitchSetting());

                //HomeSeer WD100+ dimmer
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.BravoBexWd100DimmerSetting());

                //GoapPlc Dimmer
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.GoapDimmerSetting());

                //Fibaro Motion Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.FibaroMotionSensorSetting());

                //Aeotec Wallmote
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.AeotecWallmoteSetting());

                // HomeSeer Outdoor Flood Light Motion Sensor v2
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsOutdoorFloodLightMotionSensorSettingG2());

                // HomeSeer Outdoor Motion Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsOutdoorMotionSensorSetting());
                
                // Zooz Power Switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.ZoozPowerSwitchSetting());

                // HomeSeer Fan Controller
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsFanControllerSetting());
                
                // HomeSeer WD-200/WD-200+ Switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsWd200DimmerSetting());
                
                // HomeSeer WS-200/WS-200+ Switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsWs200SwitchSetting());

                // HomeSeer WX-300
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsWx300Settings());
                
                // HomeSeer FlexSensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsFlexSensorSetting());
                
                // HomeSeer LS-100+
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsLs100Setting());
                
                // HomeSeer DS-100+/DS-150+/DS-200/DS-250 Door / Window Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsDs100Setting());
                
                // HomeSeer MS-100+
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.HsMs100Setting());
                
                // HomeSeer HSM200
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.Hsm200Settings());
                
                // Jasco Motion Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.JascoMotionSensorSetting());
                
                // Jasco Dimmer
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.JascoDimmerSwitchSetting());
                
                // Jasco Switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.JascoSwitchSetting());

                // Fibaro Dimmer2
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.FibaroDimmer2Setting());
                
                // Dome Mouse Trap
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomeMouseTrapSetting());
                
                // Dome Water Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomeWaterSensorSetting());
                
                // Dome Door Sensor
                var setting = ZwaveSettingsDevice.DomeDoorSensorSetting();
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(setting);
                // The second door sensor model is built from the first one's parameter items.
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomeDoorSensor2Setting(setting.ZwaveSettingItems));
                
                // Dome Motion Sensor
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomeMotionSensorSetting());
                
                // Dome Plug-in Switch
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomePluginSwitchSetting());
                
                // Dome Siren
                _zwaveSettingsAll.ZwaveSettingsDevices.Add(ZwaveSettingsDevice.DomeSirenSetting());
            }
            catch (Exception e)
            {
                Console.WriteLine(@"Failed to generate all ZWave settings");
                Console.WriteLine(e.Message);
            }
        }
        
    }
}
