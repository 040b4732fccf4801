// Starts the Tuya cloud stand-in and the LAN device stand-in on 127.0.0.1; runs until killed.
// Usage: TuyaCloud.exe [port (8090)] [client secret (YOUR_CLIENT_SECRET)] [devices file (devices.json)]
using System;
using System.IO;

namespace TuyaCloud
{
    static class Program
    {
        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8090;
            string secret = args.Length > 1 ? args[1] : "YOUR_CLIENT_SECRET";
            string file = args.Length > 2 ? args[2] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "devices.json");
            var cloud = new TuyaCloudServer(port, secret, File.ReadAllText(file));
            cloud.Start();
            var device = new TuyaDevice.TuyaDeviceServer(cloud.Devices);
            device.Start();
            Console.WriteLine("Tuya cloud stand-in on {0}, device stand-in on 127.0.0.1:{1}", cloud.Url, TuyaDevice.TuyaDeviceServer.Port);
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }
    }
}
