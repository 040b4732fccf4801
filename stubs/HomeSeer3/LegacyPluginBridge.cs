// Stand-in for the HomeSeer host: what part 014 needs, an HS3 plug-in run beside an HS4 plug-in in one process, as HomeSeer runs both.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using HomeSeerAPI;

namespace HomeSeer3.StandIn
{
    public partial class StandInHost
    {
        /// <summary>Set while the plug-in runs beside an HS4 plug-in, whose host reads the typed commands.</summary>
        public static bool BesideHost { get; private set; }

        /// <summary>The other host's RegisterFeaturePage(plug-in id, page, link text), for links that name an HS4 plug-in.</summary>
        static Action<string, string, string> RegisterFeaturePage;

        /// <summary>Set once InitIO has returned.</summary>
        public bool Initialized { get; private set; }

        /// <summary>
        /// Runs the plug-in exe's Main on a thread of its own, as HomeSeer starts a plug-in, and waits up to a
        /// minute until the plug-in has connected and is initialised. A link it registers for an HS4 plug-in (PluginID)
        /// becomes that plug-in's feature page on the other host. Returns its name, its PluginFunction and
        /// this host's DeviceForHs4 and UpdateDeviceFromHs4, through which the other host shares the devices.
        /// </summary>
        public static Tuple<string, Func<string, object[], object>, Func<int, Dictionary<string, object>>, Action<int, string, string>> StartBeside(
            string exePath, Action<string, string, string> registerFeaturePage)
        {
            BesideHost = true;
            RegisterFeaturePage = registerFeaturePage;
            Assembly exe = Assembly.LoadFrom(exePath);
            MethodInfo main = exe.EntryPoint;
            new Thread(() => main.Invoke(null, main.GetParameters().Length == 0 ? null : new object[] { new string[0] })) { IsBackground = true }.Start();
            for (DateTime until = DateTime.Now.AddMinutes(1); DateTime.Now < until; Thread.Sleep(100))
            {
                StandInHost host = Current;
                if (host != null && host.Initialized && host.Plugin.GetType().Assembly == exe)
                    return Tuple.Create(host.PluginName, (Func<string, object[], object>)host.Plugin.PluginFunction,
                        (Func<int, Dictionary<string, object>>)host.DeviceForHs4, (Action<int, string, string>)host.UpdateDeviceFromHs4);
            }
            throw new TimeoutException("the plug-in did not connect and initialise within a minute");
        }
    
        /// <summary>
        /// A device as the HS4 host shows it, since HomeSeer keeps one set of devices for both kinds of plug-in:
        /// name, locations, interface, the extra data's named values as text and, for a root, its children's refs.
        /// Null when there is no such device.
        /// </summary>
        public Dictionary<string, object> DeviceForHs4(int dvRef)
        {
            var dv = GetDeviceByRef(dvRef);
            if (dv == null) return null;
            return new Dictionary<string, object>
            {
                ["Name"] = dv.Name[this], ["Location"] = dv.Location[this], ["Location2"] = dv.Location2[this], ["Interface"] = dv.Interface[this],
                ["PlugExtraData"] = dv.PlugExtraData_Get(this).NamedValues.ToDictionary(p => p.Key, p => Convert.ToString(p.Value, CultureInfo.InvariantCulture)),
                ["Features"] = dv.Relationship[this] == Enums.eRelationship.Parent_Root ? dv.AssociatedDevices[this] : new int[0],
            };
        }

        /// <summary>Sets a device's Name, Location or Location2 as the HS4 host changes it.</summary>
        public void UpdateDeviceFromHs4(int dvRef, string property, string value)
        {
            var dv = Device(dvRef);
            switch (property)
            {
                case "Name": dv.Name[this] = value; break;
                case "Location": dv.Location[this] = value; break;
                case "Location2": dv.Location2[this] = value; break;
                default: throw new NotSupportedException("property " + property);
            }
            SaveEventsDevices();
        }
    }
}

namespace HomeSeerAPI
{
    public partial class PlugExtraData
    {
        public partial class clsPlugExtraData
        {
            internal IEnumerable<KeyValuePair<string, object>> NamedValues => named;
        }
    }
}
