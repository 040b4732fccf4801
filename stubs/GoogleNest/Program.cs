// Starts the Google Nest cloud stand-in (CloudServer.cs): GoogleNest.exe [port] [home.json].
// On standard input: "code" prints a new authorization code, "revoke" takes every token back, and
// "set DEVICE TRAIT FIELD VALUE" changes a trait as the device would report it.
using System;

namespace GoogleNestCloud
{
    static class Program
    {
        static void Main(string[] args)
        {
            var server = new CloudServer(args.Length > 0 ? Convert.ToInt32(args[0]) : 8091, args.Length > 1 ? args[1] : null);
            server.Start();
            server.Run("Google Nest cloud stand-in: API {0}/, token endpoint {0}/token", line =>
            {
                var w = line.Split(new[] { ' ' }, 5);
                if (w[0] == "code")
                    Console.WriteLine(server.IssueCode());
                else if (w[0] == "revoke")
                    server.Revoke();
                else if (w.Length == 5 && w[0] == "set")
                {
                    server.SetTrait(w[1], w[2], w[3], Newtonsoft.Json.Linq.JToken.Parse(w[4]));
                    Console.WriteLine(server.Trait(w[1], w[2]).ToString(Newtonsoft.Json.Formatting.None));
                }
            });
        }
    }
}
