// Stand-in for the SES notification queue (https://notifications.example): only the requests 005_EmailSms Ses sends, on 127.0.0.1.
// SesStandIn.exe --port 8088 --queue FILE
// FILE holds the queue as a JSON array of items {info, eventType, expires, practiceId, messageId, timestamp}; it is read on every
// request (a missing file is an empty queue), so a run feeds items by writing it; a DELETE writes it back without the removed item.
//   GET    /ses/{practiceId}              the practice's queued items
//   DELETE /ses/{practiceId}/{timestamp}  removes the practice's first item with that timestamp (404 if none)
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SesStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var port = int.Parse(args[Array.IndexOf(args, "--port") + 1]);
            var queue = args[Array.IndexOf(args, "--queue") + 1];
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            Console.WriteLine($"SES stand-in listening on http://127.0.0.1:{port}/, queue {queue}");
            while (true)
            {
                var ctx = listener.GetContext();
                var parts = ctx.Request.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
                var items = File.Exists(queue) ? JArray.Parse(File.ReadAllText(queue)) : new JArray();
                int status = 200;
                string body = "";
                if (ctx.Request.HttpMethod == "GET" && parts.Length == 2 && parts[0] == "ses")
                    body = new JArray(items.Where(i => (string)i["practiceId"] == parts[1])).ToString(Formatting.None);
                else if (ctx.Request.HttpMethod == "DELETE" && parts.Length == 3 && parts[0] == "ses" && long.TryParse(parts[2], out var ts))
                {
                    var item = items.FirstOrDefault(i => (string)i["practiceId"] == parts[1] && (long)i["timestamp"] == ts);
                    if (item == null) { status = 404; body = "no such item"; }
                    else { item.Remove(); File.WriteAllText(queue, items.ToString(Formatting.Indented)); }
                }
                else { status = 404; body = "not found"; }
                Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} -> {status}");
                var bytes = Encoding.UTF8.GetBytes(body);
                ctx.Response.StatusCode = status;
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }
    }
}
