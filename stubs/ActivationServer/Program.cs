// Stand-in for the vendor's activation and update server, which can't be had. It listens on 127.0.0.1 only, reads
// the requests that FenroNor.Swp sends (header RequestType, body: '#'-separated fields, the first holding the serial
// number, for activations the request code SERIAL;PRODUCT;VERSION;HARDWARE_ID) and ALWAYS refuses them with the
// protocol's own refusal codes (ExtendedHttpStatusCode): 210 InvalidSerialNumber when the request carries no
// well-formed serial number, else 213 UnknownSerialNumber, as this server has issued no licence. It grants nothing.
// Start: mono ActivationServer.exe [--port 18080] [--lifetime SECONDS] [--max-requests N]; it stops at the lifetime,
// after N requests, on Ctrl+C or when its standard input closes with --stdin.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace ActivationServer
{
    internal static class Program
    {
        private const int InvalidSerialNumber = 210, UnknownSerialNumber = 213;
        private const int MaxBody = 64 * 1024;

        private static int Main(string[] args)
        {
            int port = 18080, lifetime = 0, maxRequests = 0;
            bool watchStdin = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--lifetime": lifetime = int.Parse(args[++i]); break;
                    case "--max-requests": maxRequests = int.Parse(args[++i]); break;
                    case "--stdin": watchStdin = true; break;
                    default:
                        Console.Error.WriteLine("usage: ActivationServer.exe [--port 18080] [--lifetime SECONDS] [--max-requests N] [--stdin]");
                        return 64;
                }
            }

            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("[ActivationServer] listening on http://127.0.0.1:" + port + "/ (refuses every request)");

            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            if (lifetime > 0) new Timer(_ => stop.Set(), null, lifetime * 1000, Timeout.Infinite);
            if (watchStdin) new Thread(() => { while (Console.In.ReadLine() != null) { } stop.Set(); }) { IsBackground = true }.Start();

            int served = 0;
            var worker = new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); }
                    catch (Exception) { break; }
                    try { Refuse(ctx); }
                    catch (Exception e) { Console.WriteLine("[ActivationServer] request failed: " + e.Message); }
                    if (maxRequests > 0 && Interlocked.Increment(ref served) >= maxRequests) stop.Set();
                }
            }) { IsBackground = true };
            worker.Start();

            stop.WaitOne();
            listener.Stop();
            listener.Close();
            Console.WriteLine("[ActivationServer] stopped");
            return 0;
        }

        private static void Refuse(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            string body = "";
            if (req.HasEntityBody)
            {
                var buffer = new byte[MaxBody];
                int total = 0, n;
                using (var s = req.InputStream)
                    while (total < MaxBody && (n = s.Read(buffer, total, MaxBody - total)) > 0) total += n;
                body = Encoding.UTF8.GetString(buffer, 0, total);
            }
            string type = req.Headers["RequestType"] ?? "(none)";
            string serial = Serial(type, body);
            int code = serial == null ? InvalidSerialNumber : UnknownSerialNumber;
            string reason = code == InvalidSerialNumber ? "InvalidSerialNumber" : "UnknownSerialNumber";
            Console.WriteLine("[ActivationServer] " + req.HttpMethod + " " + req.Url.AbsolutePath + " RequestType=" + type
                + " serial=" + (serial == null ? "(none)" : Mask(serial)) + " -> " + code + " " + reason);

            var res = ctx.Response;
            res.StatusCode = code;
            res.StatusDescription = reason;
            var text = Encoding.UTF8.GetBytes(reason);
            res.ContentType = "text/plain; charset=utf-8";
            res.ContentLength64 = text.Length;
            res.OutputStream.Write(text, 0, text.Length);
            res.Close();
        }

        /// <summary>The serial number a request carries, or null when it has none in the form its type needs.</summary>
        private static string Serial(string type, string body)
        {
            string first = body.Split('#')[0].Trim();
            if (first.Length == 0) return null;
            bool requestCode = type == "Activation" || type == "SwappedActivation" || type == "NetworkActivation" || type == "NetworkSwappedActivation";
            if (!requestCode) return first;
            var parts = first.Split(';');
            if (parts.Length != 4) return null;
            foreach (var p in parts) if (p.Length == 0) return null;
            return parts[0];
        }

        private static string Mask(string serial)
        {
            return serial.Length <= 4 ? "****" : serial.Substring(0, 4) + new string('*', serial.Length - 4);
        }
    }
}
