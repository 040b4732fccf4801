// Stand-in Z-Wave controller as a program: listens on 127.0.0.1 (port from the first argument,
// else 2001, the plug-in's default Ethernet port) and takes typed commands on standard input.
using System;

namespace ZWaveController
{
    static class Program
    {
        static void Main(string[] args)
        {
            var port = args.Length > 0 ? int.Parse(args[0]) : 2001;
            var controller = new Controller(port);
            controller.Start();
            Console.WriteLine($"Z-Wave controller stand-in on 127.0.0.1:{controller.Port}, home id {controller.HomeId:X8}");
            Console.WriteLine(controller.Command("nodes"));
            string line;
            while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
                Console.WriteLine(controller.Command(line));
            controller.Stop();
        }
    }
}
