// Stand-in for the vendor's licence and update server, on this machine only (not the vendor's server).
// Licence requests are always refused; files are served from a folder it is given.
//   mono out/vendor/VendorServer.exe [--port 8765] [--files DIR]
//   /license/...        any method: 403 {"valid":false,"message":"licence refused"}
//   GET /files/<path>   that file from DIR, 404 if absent
//   GET /ping           200 "ok" (the reachability probe)
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace VendorStandIn
{
    public sealed class VendorServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _filesDir;
        private readonly Thread _thread;

        public VendorServer(int port, string filesDir)
        {
            _filesDir = Path.GetFullPath(filesDir ?? Directory.GetCurrentDirectory());
            BaseUrl = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(BaseUrl);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "VendorServer" };
            _thread.Start();
        }

        public string BaseUrl { get; }

        public static int Main(string[] args)
        {
            int port = 8765;
            string files = Directory.GetCurrentDirectory();
            for (int i = 0; i + 1 < args.Length; i++)
            {
                if (args[i] == "--port") port = int.Parse(args[++i]);
                else if (args[i] == "--files") files = args[++i];
            }
            using (var server = new VendorServer(port, files))
            {
                Console.WriteLine("Vendor server stand-in on " + server.BaseUrl + ", files from " + server._filesDir);
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch { return; }
                try { Answer(context); }
                catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
                finally { try { context.Response.Close(); } catch { } }
            }
        }

        private void Answer(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            HttpListenerResponse response = context.Response;
            string path = Uri.UnescapeDataString(request.Url.AbsolutePath);
            Console.WriteLine(request.HttpMethod + " " + path);

            if (path.StartsWith("/license/", StringComparison.OrdinalIgnoreCase) || path.Equals("/license", StringComparison.OrdinalIgnoreCase))
            {
                Write(response, 403, "application/json", Encoding.UTF8.GetBytes("{\"valid\":false,\"message\":\"licence refused\"}"));
            }
            else if (request.HttpMethod == "GET" && path == "/ping")
            {
                Write(response, 200, "text/plain", Encoding.UTF8.GetBytes("ok"));
            }
            else if (request.HttpMethod == "GET" && path.StartsWith("/files/"))
            {
                string full = Path.GetFullPath(Path.Combine(_filesDir, path.Substring("/files/".Length)));
                bool inside = full.StartsWith(_filesDir.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
                if (inside && File.Exists(full)) Write(response, 200, "application/octet-stream", File.ReadAllBytes(full));
                else Write(response, 404, "text/plain", Encoding.UTF8.GetBytes("not found"));
            }
            else
            {
                Write(response, 404, "text/plain", Encoding.UTF8.GetBytes("not found"));
            }
        }

        private static void Write(HttpListenerResponse response, int status, string contentType, byte[] body)
        {
            response.StatusCode = status;
            response.ContentType = contentType;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch { }
        }
    }
}
