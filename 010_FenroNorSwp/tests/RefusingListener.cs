using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

/// <summary>
/// Loopback HTTP listener in the place of the activation server or the network licence server: it records each
/// request (RequestType header and body) and refuses it with the status code given, as those servers do.
/// </summary>
sealed class RefusingListener : IDisposable
{
    readonly HttpListener listener = new HttpListener();
    public readonly List<string> RequestTypes = new List<string>();
    public readonly List<string> Bodies = new List<string>();
    public readonly int Port = FreePort();

    public string Url => "http://127.0.0.1:" + Port + "/NetworkLicense/";

    public RefusingListener(int status)
    {
        listener.Prefixes.Add(Url);
        listener.Start();
        new Thread(() =>
        {
            try
            {
                while (true)
                {
                    HttpListenerContext ctx = listener.GetContext();
                    using (var reader = new StreamReader(ctx.Request.InputStream))
                        Bodies.Add(reader.ReadToEnd());
                    RequestTypes.Add(ctx.Request.Headers["RequestType"]);
                    ctx.Response.StatusCode = status;
                    ctx.Response.StatusDescription = "Refused";
                    ctx.Response.Close();
                }
            }
            catch (Exception)
            {
            }
        }) { IsBackground = true }.Start();
    }

    public static int FreePort()
    {
        var l = new TcpListener(IPAddress.Loopback, 0);
        l.Start();
        int port = ((IPEndPoint)l.LocalEndpoint).Port;
        l.Stop();
        return port;
    }

    public void Dispose() => listener.Close();
}
