// LokalniServisi: a local stand-in of the outside services the program talks to (the e-invoice services,
// the payments service, the tax authority's fiscalisation service). It is not those services: it listens on
// 127.0.0.1 only, each service under its own path prefix, and keeps its data in memory.
// Start: mono LokalniServisi.exe <port> [settings.json]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace LokalniServisi
{
    /// <summary>One service of the stand-in; every class implementing it is served under its Prefix.</summary>
    public interface IServis
    {
        /// <summary>Path prefix, e.g. "/mojeracun/".</summary>
        string Prefix { get; }
        /// <summary>Reads the service's own part of the settings (the whole settings object, may be empty).</summary>
        void Postavi(JObject postavke);
        /// <summary>Answers one request; path is the part after the prefix.</summary>
        void Obradi(HttpListenerContext ctx, string put);
    }

    public sealed class Posluzitelj : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly List<IServis> _servisi;
        public int Port { get; }

        public Posluzitelj(int port, JObject postavke)
        {
            Port = port;
            _servisi = typeof(Posluzitelj).Assembly.GetTypes()
                .Where(t => typeof(IServis).IsAssignableFrom(t) && t.IsClass && !t.IsAbstract)
                .Select(t => (IServis)Activator.CreateInstance(t)).ToList();
            foreach (var s in _servisi) s.Postavi(postavke ?? new JObject());
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            new Thread(Slusaj) { IsBackground = true }.Start();
        }

        /// <summary>The service of the given type, for a test to look at its state.</summary>
        public T Servis<T>() where T : IServis => _servisi.OfType<T>().First();

        private void Slusaj()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Posluzi(ctx));
            }
        }

        private void Posluzi(HttpListenerContext ctx)
        {
            try
            {
                string put = ctx.Request.Url.AbsolutePath;
                var servis = _servisi.FirstOrDefault(s => put.StartsWith(s.Prefix, StringComparison.OrdinalIgnoreCase));
                if (servis == null) Odgovori(ctx, 404, "text/plain", "Not found");
                else lock (servis) servis.Obradi(ctx, put.Substring(servis.Prefix.Length));
            }
            catch (Exception ex)
            {
                try { Odgovori(ctx, 500, "text/plain", ex.Message); } catch { }
            }
        }

        public static string Tijelo(HttpListenerContext ctx)
        {
            using (var r = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) return r.ReadToEnd();
        }

        public static void Odgovori(HttpListenerContext ctx, int status, string contentType, string tijelo)
        {
            byte[] b = Encoding.UTF8.GetBytes(tijelo ?? "");
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType + "; charset=utf-8";
            ctx.Response.ContentLength64 = b.Length;
            ctx.Response.OutputStream.Write(b, 0, b.Length);
            ctx.Response.OutputStream.Close();
        }

        public static void Json(HttpListenerContext ctx, int status, JToken tijelo) =>
            Odgovori(ctx, status, "application/json", tijelo.ToString(Newtonsoft.Json.Formatting.None));

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch { }
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 5080;
            JObject postavke = args.Length > 1 ? JObject.Parse(File.ReadAllText(args[1])) : new JObject();
            using (new Posluzitelj(port, postavke))
            {
                Console.WriteLine("LokalniServisi: http://127.0.0.1:" + port + "/");
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
