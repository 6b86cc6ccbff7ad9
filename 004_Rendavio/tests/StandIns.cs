using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Rendavio.Tests
{
    // Starts the Rendavio stand-ins the tests use (unless already listening): 8187 as in App.config, 8188 with its clock 30 minutes ahead, 8189 with tokens of 10 min 2 s, 8190 with tokens of 5 min.
    public sealed class StandIns : IDisposable
    {
        public const string Key = "test-key", Name = "Test User";
        public const string Url = "http://127.0.0.1:8187", FastClockUrl = "http://127.0.0.1:8188", ShortTokenUrl = "http://127.0.0.1:8189", NearExpiryUrl = "http://127.0.0.1:8190";
        static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
        public static readonly string Log = Path.Combine(Dir, "standin-8187.log");
        readonly List<Process> _started = new List<Process>();

        public StandIns()
        {
            Start(8187, "");
            Start(8188, "--clock-offset-minutes 30");
            Start(8189, "--token-seconds 602");
            Start(8190, "--token-seconds 300");
        }

        void Start(int port, string options)
        {
            if (Listening(port)) return;
            // The key argument pairs the API key with the display name that TestConnection is
            // expected to return.
            var args = $"\"{Path.Combine(Dir, "RendavioStandIn.exe")}\" --port {port} --key \"{Key}={Name}\" --log \"{Path.Combine(Dir, $"standin-{port}.log")}\" {options}";
            _started.Add(Process.Start(new ProcessStartInfo("mono", args) { UseShellExecute = false }));
            // Polls up to 100 times at 100 ms, about 10 s, for the port to open.
            for (var i = 0; i < 100 && !Listening(port); i++) Thread.Sleep(100);
        }

        static bool Listening(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        /// <summary>
        /// One JSON record per line; a missing log file gives an empty array.
        /// </summary>
        public static string[] Records() => File.Exists(Log) ? File.ReadAllLines(Log) : new string[0];

        /// <summary>
        /// The item field of the newest record; it throws if the log is empty.
        /// </summary>
        public static JToken LastItem() => JObject.Parse(Records().Last())["item"];

        public void Dispose() => _started.ForEach(p => p.Kill());
    }

    [CollectionDefinition("stand-in")]
    public class StandInCollection : ICollectionFixture<StandIns> { }
}
