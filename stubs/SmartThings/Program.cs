// Starts the SmartThings cloud stand-in (CloudServer.cs): SmartThings.exe [port] [home.json].
// Each line "set DEVICE COMPONENT CAPABILITY ATTRIBUTE VALUE" on standard input changes a status
// as the device would report it.
using System;

namespace SmartThingsCloud
{
    static class Program
    {
        static void Main(string[] args)
        {
            var server = new CloudServer(args.Length > 0 ? Convert.ToInt32(args[0]) : 8090, args.Length > 1 ? args[1] : null);
            server.Start();
            server.Run("SmartThings cloud stand-in: API {0}/v1, POST {0}/tokens for a personal access token", line =>
            {
                var w = line.Split(new[] { ' ' }, 6);
                if (w.Length == 6 && w[0] == "set")
                {
                    server.SetAttribute(w[1], w[2], w[3], w[4], Newtonsoft.Json.Linq.JToken.Parse(w[5]));
                    Console.WriteLine(server.Status(w[1]).ToString(Newtonsoft.Json.Formatting.None));
                }
            });
        }
    }
}
