// Stand-in for the HomeSeer host: what part 014 needs, an HS3 plug-in run beside an HS4 plug-in in one process, as HomeSeer runs both.
using System;
using System.Reflection;
using System.Threading;

namespace HomeSeer3.StandIn
{
    public partial class StandInHost
    {
        /// <summary>Set while the plug-in runs beside an HS4 plug-in, whose host reads the typed commands.</summary>
        public static bool BesideHost { get; private set; }

        /// <summary>Set once InitIO has returned.</summary>
        public bool Initialized { get; private set; }

        /// <summary>
        /// Runs the plug-in exe's Main on a thread of its own, as HomeSeer starts a plug-in, and waits up to a
        /// minute until the plug-in has connected and is initialised. Returns its name and its PluginFunction.
        /// </summary>
        public static Tuple<string, Func<string, object[], object>> StartBeside(string exePath)
        {
            BesideHost = true;
            Assembly exe = Assembly.LoadFrom(exePath);
            MethodInfo main = exe.EntryPoint;
            new Thread(() => main.Invoke(null, main.GetParameters().Length == 0 ? null : new object[] { new string[0] })) { IsBackground = true }.Start();
            for (DateTime until = DateTime.Now.AddMinutes(1); DateTime.Now < until; Thread.Sleep(100))
            {
                StandInHost host = Current;
                if (host != null && host.Initialized && host.Plugin.GetType().Assembly == exe)
                    return Tuple.Create(host.PluginName, (Func<string, object[], object>)host.Plugin.PluginFunction);
            }
            throw new TimeoutException("the plug-in did not connect and initialise within a minute");
        }
    }
}
