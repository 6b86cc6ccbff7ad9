// Stand-in for the Rendavio CRM web API: only the requests that 004_Rendavio (Actions, RendavioAuth) sends, on 127.0.0.1.
// RendavioStandIn.exe [--port 8087] [--key KEY[=Display Name]]... [--site NAME] [--log FILE] [--token-seconds 3600] [--clock-offset-minutes 0]
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace RendavioStandIn
{
    public static class Program
    {
        static readonly Dictionary<string, JObject> Users = new Dictionary<string, JObject>(); // api key -> user
        static readonly Dictionary<string, JObject> Tokens = new Dictionary<string, JObject>(); // token -> user
        static readonly Dictionary<string, JObject> Items = new Dictionary<string, JObject>(); // "path/_id" -> event or upload
        static string _site = "main", _log;
        static int _tokenSeconds = 3600;
        static double _offsetMinutes;
        static DateTimeOffset Now => DateTimeOffset.Now.AddMinutes(_offsetMinutes);

        public static void Main(string[] args)
        {
            var port = 8087;
            var keys = new List<string>();
            for (var i = 0; i + 1 < args.Length; i += 2)
            {
                var v = args[i + 1];
                if (args[i] == "--port") port = int.Parse(v);
                else if (args[i] == "--key") keys.Add(v);
                else if (args[i] == "--site") _site = v;
                else if (args[i] == "--log") _log = v;
                else if (args[i] == "--token-seconds") _tokenSeconds = int.Parse(v);
                else if (args[i] == "--clock-offset-minutes") _offsetMinutes = double.Parse(v);
                else throw new ArgumentException("unknown option " + args[i]);
            }
            foreach (var k in keys)
            {
                var kv = k.Split(new[] { '=' }, 2);
                Users[kv[0]] = new JObject { ["_id"] = Guid.NewGuid().ToString("N"), ["displayName"] = kv[kv.Length - 1], ["verified"] = Now, ["roles"] = new JArray("user"), ["currentSite"] = _site };
            }
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            Console.WriteLine($"Rendavio stand-in listening on http://127.0.0.1:{port}/");
            while (true)
            {
                var ctx = listener.GetContext();
                int status;
                string body;
                try { (status, body) = Handle(ctx.Request); }
                catch (Exception ex) { (status, body) = Error(400, ex.Message); }
                var data = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(data, 0, data.Length);
                ctx.Response.Close();
            }
        }

        static (int, string) Handle(HttpListenerRequest req)
        {
            var path = req.Url.AbsolutePath;
            var ms = new MemoryStream();
            req.InputStream.CopyTo(ms);
            var bytes = ms.ToArray();
            if (req.HttpMethod == "POST" && path == "/login")
            {
                var key = WebUtility.UrlDecode(Regex.Match(Encoding.UTF8.GetString(bytes), "(?:^|&)apiKey=([^&]*)").Groups[1].Value);
                if (!Users.TryGetValue(key, out var known)) return Error(401, "unknown apiKey");
                var token = Guid.NewGuid().ToString("N");
                var user = (JObject)known.DeepClone();
                user["jwtExpiry"] = Now.AddSeconds(_tokenSeconds);
                Tokens[token] = user;
                return (200, new JObject { ["jwt"] = token, ["user"] = user }.ToString());
            }
            if (req.HttpMethod == "GET" && path == "/api/system/current-time") return (200, new JObject { ["currentTime"] = Now.ToString("o") }.ToString());
            var auth = req.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Bearer ") || !Tokens.TryGetValue(auth.Substring(7), out var u) || (DateTimeOffset)u["jwtExpiry"] <= Now) return Error(401, "missing, unknown or expired token");
            if (req.HttpMethod == "GET" && path == "/api/sites") return (200, new JArray(new JObject { ["_id"] = _site, ["name"] = _site }).ToString());
            if (req.HttpMethod == "POST" && path == "/api/events" && req.ContentType.StartsWith("application/json")) return Store(path, JObject.Parse(Encoding.UTF8.GetString(bytes)));
            if (req.HttpMethod == "POST" && req.ContentType.StartsWith("multipart/form-data")) return Store(path, Upload(req.ContentType, bytes));
            if (req.HttpMethod == "DELETE" && Items.Remove(path)) return Record("DELETE", path, null);
            return Error(404, $"{req.HttpMethod} {path} not found");
        }

        static JObject Upload(string contentType, byte[] bytes)
        {
            var latin1 = Encoding.GetEncoding(28591);
            var boundary = "--" + Regex.Match(contentType, "boundary=\"?([^\";]+)").Groups[1].Value;
            var part = latin1.GetString(bytes).Split(new[] { boundary }, StringSplitOptions.None)[1];
            var split = part.IndexOf("\r\n\r\n");
            var head = part.Substring(0, split);
            var data = latin1.GetBytes(part.Substring(split + 4, part.Length - split - 6));
            return new JObject { ["field"] = Regex.Match(head, "\\bname=\"([^\"]*)\"").Groups[1].Value, ["fileName"] = Regex.Match(head, "filename=\"([^\"]*)\"").Groups[1].Value, ["size"] = data.Length, ["bytes"] = Convert.ToBase64String(data) };
        }

        static (int, string) Store(string path, JObject item)
        {
            item["_id"] = Guid.NewGuid().ToString("N");
            Items[path + "/" + item["_id"]] = item;
            Record("POST", path, item);
            return (201, item.ToString());
        }

        static (int, string) Record(string method, string path, JObject item)
        {
            var line = new JObject { ["time"] = Now, ["method"] = method, ["path"] = path, ["item"] = item }.ToString(Formatting.None);
            Console.WriteLine(line);
            if (_log != null) File.AppendAllText(_log, line + "\n");
            return (204, "");
        }

        static (int, string) Error(int status, string message) => (status, new JObject { ["error"] = message }.ToString());
    }
}
