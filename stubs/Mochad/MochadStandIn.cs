// Stand-in for the mochad daemon (X10 CM15A/CM19A relay): listens on 127.0.0.1:1099, prints each command line it
// gets, and sends the powerline receive lines that a test or a typed line gives it, stamped as mochad stamps them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Mochad
{
    public class MochadStandIn
    {
        readonly TcpListener listener;
        readonly List<StreamWriter> clients = new List<StreamWriter>();
        public readonly List<string> Received = new List<string>();

        public MochadStandIn(int port = 1099) { listener = new TcpListener(IPAddress.Loopback, port); }

        public void Start()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        void Accept()
        {
            while (true)
            {
                var client = listener.AcceptTcpClient();
                lock (clients) clients.Add(new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true });
                new Thread(() => Read(client)) { IsBackground = true }.Start();
            }
        }

        void Read(TcpClient client)
        {
            try
            {
                var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    Console.WriteLine("mochad: got " + line);
                    lock (Received) { Received.Add(line); Monitor.PulseAll(Received); }
                }
            }
            catch (IOException) { }
        }

        public int ClientCount { get { lock (clients) return clients.Count; } }

        /// <summary>Sends a receive line such as "Rx PL HouseUnit: A3 Func: On" to every connected client, after the date and time.</summary>
        public void Send(string line)
        {
            var stamped = DateTime.Now.ToString("MM/dd HH:mm:ss ") + line;
            lock (clients)
                foreach (var writer in clients.ToList())
                    try { writer.WriteLine(stamped); }
                    catch (IOException) { clients.Remove(writer); }
        }

        /// <summary>Waits until the lines received since <paramref name="from"/> number at least <paramref name="count"/>; returns them.</summary>
        public List<string> WaitForLines(int from, int count, int timeoutMs = 5000)
        {
            var until = DateTime.Now.AddMilliseconds(timeoutMs);
            lock (Received)
            {
                while (Received.Count < from + count && DateTime.Now < until) Monitor.Wait(Received, 100);
                return Received.Skip(from).ToList();
            }
        }

        static void Main()
        {
            var mochad = new MochadStandIn();
            mochad.Start();
            Console.WriteLine("mochad stand-in on 127.0.0.1:1099; type a line such as: Rx PL HouseUnit: A3 Func: On");
            string line;
            while ((line = Console.ReadLine()) != null)
                if (line.Trim() != "") mochad.Send(line.Trim());
        }
    }
}
