// Stand-in for HSCF, HomeSeer's remoting library: a client "connects" to the stand-in host in the same process.
using System;
using HomeSeer3.StandIn;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;

namespace HSCF.Communication.Scs.Communication
{
    public enum CommunicationStates { Disconnected, Connected }
}

namespace HSCF.Communication.Scs.Communication.EndPoints
{
    public abstract partial class ScsEndPoint { }
}

namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
{
    public partial class ScsTcpEndPoint : ScsEndPoint
    {
        public string IpAddress { get; }
        public int TcpPort { get; }
        public ScsTcpEndPoint(string ipAddress, int port) { IpAddress = ipAddress; TcpPort = port; }
    }
}

namespace HSCF.Communication.ScsServices.Client
{
    public partial interface IScsServiceClient<T> : IDisposable where T : class
    {
        T ServiceProxy { get; }
        CommunicationStates CommunicationState { get; }
        event EventHandler Connected;
        event EventHandler Disconnected;
        void Connect();
        void Disconnect();
    }

    public static partial class ScsServiceClientBuilder
    {
        /// <summary>
        /// The endpoint is ignored in this stub, while HSCF's client connects to it over TCP when
        /// Connect is called.
        /// </summary>
        public static IScsServiceClient<T> CreateClient<T>(ScsEndPoint endpoint, object clientObject = null) where T : class
            => new StandInClient<T>(clientObject);
    }

    /// <summary>A client whose proxy is the in-process stand-in host; it stays connected until the host shuts the plug-in down.</summary>
    public partial class StandInClient<T> : IScsServiceClient<T> where T : class
    {
        readonly object clientObject;
        public StandInClient(object clientObject) { this.clientObject = clientObject; }
        public T ServiceProxy { get; private set; }
        public CommunicationStates CommunicationState
            => ServiceProxy != null && !StandInHost.Current.Stopped ? CommunicationStates.Connected : CommunicationStates.Disconnected;
        public event EventHandler Connected;
        public event EventHandler Disconnected;

        public void Connect()
        {
            var host = StandInHost.Start(clientObject);
            host.Stopping += (s, e) => Disconnected?.Invoke(this, EventArgs.Empty);
            ServiceProxy = (T)(object)host;
            Connected?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// This only drops the proxy and raises no Disconnected event, whereas HSCF's client raises
        /// Disconnected when it disconnects.
        /// </summary>
        public void Disconnect() { ServiceProxy = null; }
        public void Dispose() { ServiceProxy = null; }
    }
}
