// Shared by the web-service stand-ins in stubs/ (linked into each of their projects): a web server
// on 127.0.0.1 that reads each request's body and writes back what the stand-in answers.
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Text;
using System.Threading;

namespace StandIn
{
    public abstract class HttpStandIn
    {
        /// <summary>Thrown by Answer: the request is answered with this status code and body.</summary>
        public class Failure : Exception
        {
            public int Code;
            public string Body;

            public Failure(int code, string message, string body) : base(message)
            {
                Code = code;
                Body = body;
            }
        }

        private readonly HttpListener _listener = new HttpListener();

        public string Url { get; }

        protected HttpStandIn(int port)
        {
            Url = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(Url + "/");
        }

        public virtual void Start()
        {
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public virtual void Stop() => _listener.Close();

        /// <summary>Prints the banner, then hands each line typed on standard input to command until it ends, and runs on.</summary>
        public void Run(string banner, Action<string> command)
        {
            Console.WriteLine(banner, Url);
            string line;
            while ((line = Console.ReadLine()) != null)
                command(line);
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>The reply's text (null for none) to a request with its body; it may set the response's status code and content type (JSON by default).</summary>
        protected abstract string Answer(HttpListenerRequest request, string body, HttpListenerResponse response);

        /// <summary>The failure that answers a request whose Answer threw something else.</summary>
        protected virtual Failure Fault(Exception e) => new Failure(500, e.Message, null);

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            try
            {
                context.Response.ContentType = "application/json";
                string reply;
                try
                {
                    Stream input = context.Request.InputStream;
                    if (context.Request.Headers["Content-Encoding"] == "gzip")
                        input = new GZipStream(input, CompressionMode.Decompress);
                    reply = Answer(context.Request, new StreamReader(input).ReadToEnd(), context.Response);
                }
                catch (Exception e)
                {
                    var failure = e as Failure ?? Fault(e);
                    context.Response.StatusCode = failure.Code;
                    reply = failure.Body;
                }
                if (reply != null)
                {
                    var bytes = Encoding.UTF8.GetBytes(reply);
                    context.Response.ContentLength64 = bytes.Length;
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                }
                context.Response.Close();
            }
            catch (Exception)
            {
                // the client is gone
            }
        }
    }
}
