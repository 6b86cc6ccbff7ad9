/*
 * Runs HarvestHost.exe under mono as a child process and gives a WCF channel to it. HOME is set to
 * a new temp folder and the XDG variables are removed, so the host's saved state lives in that
 * folder and starts from the defaults. Restart keeps both the folder and the address, so saved
 * state carries over and the same channel still works. Dispose stops the host, then deletes the
 * folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using Xunit;

namespace WcfHarvestServiceLibrary.Tests
{
    /// <summary>
    /// The host program in its own process on a free loopback port, with a home folder of its own (fresh saved state),
    /// and a WCF client of it.
    /// </summary>
    public sealed class HarvestHostProcess : IDisposable
    {
        private readonly string _home = Path.Combine(Path.GetTempPath(), "harvest-home-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The port is chosen once, so a restarted host listens at the same address.
        /// </summary>
        private readonly string _address = $"http://127.0.0.1:{FreePort()}/EmailHarvestService";
        private Process _process;
        public IEmailHarvestService Service { get; }
        public Process Process => _process;

        public HarvestHostProcess()
        {
            Directory.CreateDirectory(_home);
            Start();
            // The channel is made once and reused across restarts; it reaches whichever process is
            // listening at the address.
            Service = ChannelFactory<IEmailHarvestService>.CreateChannel(new BasicHttpBinding(), new EndpointAddress(_address));
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        private void Start()
        {
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HarvestHost.exe");
            // Standard output is redirected so that Start can read the host's ready line.
            var psi = new ProcessStartInfo("mono", $"\"{exe}\" {_address}") { UseShellExecute = false, RedirectStandardOutput = true };
            psi.EnvironmentVariables["HOME"] = _home;
            psi.EnvironmentVariables.Remove("XDG_CONFIG_HOME");
            psi.EnvironmentVariables.Remove("XDG_DATA_HOME");
            _process = Process.Start(psi);
            // Blocks until the host prints its first line, and fails unless that line is the
            // expected listening message.
            Assert.Equal($"EmailHarvestService listening on {_address}", _process.StandardOutput.ReadLine());
        }

        /// <summary>Stops the host as SIGTERM does, then starts it again.</summary>
        public void Restart()
        {
            Stop();
            Start();
        }

        private void Stop()
        {
            Process.Start("kill", $"-TERM {_process.Id}").WaitForExit();
            // Waits up to 30 s for the host to shut down on its own, then kills it.
            if (!_process.WaitForExit(30000)) _process.Kill();
        }

        public void Dispose()
        {
            Stop();
            // Deleted after Stop, so the host has exited before its folder goes.
            Directory.Delete(_home, true);
        }
    }
}
