// Stands in for the passport web API that R3 posts to: an HTTP listener on 127.0.0.1 that checks Basic credentials from its settings, stores the posted JSON and answers 200, or 401.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace PassportApi
{
    public class PassportApiServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly string authorization;
        public string Url { get; }
        public List<string> Received { get; } = new List<string>();

        public PassportApiServer(string login, string password)
        {
            authorization = "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(login + ":" + password));
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/api/passport/";
            probe.Stop();
            listener.Prefixes.Add(Url);
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; }
                var allowed = context.Request.Headers["Authorization"] == authorization;
                if (allowed)
                    using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        lock (Received) Received.Add(reader.ReadToEnd());
                context.Response.StatusCode = allowed ? 200 : 401;
                context.Response.Close();
            }
        }

        public void Dispose() => listener.Close();
    }
}
