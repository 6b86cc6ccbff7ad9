using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace Rendavio.Tests
{
    [Collection("stand-in")]
    public class ActionsTests
    {
        [Fact]
        public void TestConnectionReturnsTheUsersDisplayName() => Assert.Equal(StandIns.Name, new Actions(StandIns.Key).TestConnection());

        [Fact]
        public void TestConnectionWithAWrongKeyReturnsNull() => Assert.Null(new Actions("wrong-key").TestConnection());

        [Fact]
        public void TestConnectionWithNoServerReturnsNull()
        {
            var actions = new Actions(StandIns.Key);
            // Reads the private _rendavioAuth field through reflection to point it at port 1 on
            // loopback, where the connection is refused.
            var auth = (RendavioAuth)typeof(Actions).GetField("_rendavioAuth", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(actions);
            auth.RendavioUrl = "http://127.0.0.1:1";
            Assert.Null(actions.TestConnection());
        }

        [Fact]
        public void TestConnectionWithAnEmptyUrlSettingUsesTheBuiltInAddressAndReturnsNull()
        {
            var config = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".config");
            File.WriteAllText(config, "<configuration><appSettings><add key=\"RendavioUrl\" value=\"\" /></appSettings></configuration>");
            // A separate AppDomain with its own config file gives Actions an empty RendavioUrl
            // setting without touching this process's App.config.
            var domain = AppDomain.CreateDomain("empty RendavioUrl", null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config });
            // The result crosses the domain boundary as a bool stored with SetData and read back
            // with GetData.
            domain.DoCallBack(() => AppDomain.CurrentDomain.SetData("null", new Actions(StandIns.Key).TestConnection() == null));
            Assert.Equal(true, domain.GetData("null"));
            AppDomain.Unload(domain);
            File.Delete(config);
        }

        [Theory]
        [InlineData("c1", 130)]
        [InlineData(null, 20)]
        public void SendSmsPostsOneEvent(string clientId, int length)
        {
            // Builds a body of the given length that cycles a to z: 130 characters exceeds the
            // 120-character title and 20 does not.
            var body = string.Concat(Enumerable.Range(0, length).Select(i => (char)('a' + i % 26)));
            var before = StandIns.Records().Length;
            new Actions(StandIns.Key).SendSms(clientId, "Zoë", "Ngô", "0412 345 678", body);
            Assert.Equal(before + 1, StandIns.Records().Length);
            var evt = StandIns.LastItem();
            // A null client id is posted as an empty clientIds array.
            Assert.Equal(clientId == null ? new string[0] : new[] { clientId }, evt["clientIds"].ToObject<string[]>());
            Assert.Equal("sms", (string)evt["type"]);
            Assert.Equal(body, (string)evt["info"]);
            // The title is the body's first 120 characters, or the whole body if shorter: length
            // 130 gives 120 and length 20 gives 20.
            Assert.Equal(body.Substring(0, Math.Min(length, 120)), (string)evt["title"]);
            // The number joins first name, last name and phone in angle brackets, with the
            // non-ASCII names passed through unchanged.
            Assert.Equal("Zoë Ngô <0412 345 678>", (string)evt["number"]);
        }

        [Fact]
        public void OpenClientRecordStartsTheRecordsUrlOnTheConfiguredRoot()
        {
            // Mono starts a URL only as a program of that name found on PATH (its xdg-open fallback fails): put one there that leaves a mark.
            var dir = Path.Combine(Path.GetTempPath(), "rendavio-open-" + Guid.NewGuid().ToString("N"));
            var program = Path.Combine(dir, StandIns.Url + "/clients/c42");
            var mark = Path.Combine(dir, "opened");
            Directory.CreateDirectory(Path.GetDirectoryName(program));
            File.WriteAllText(program, $"#!/bin/sh\ntouch '{mark}'\n");
            Process.Start(new ProcessStartInfo("chmod", $"+x '{program}'") { UseShellExecute = false }).WaitForExit();
            var path = Environment.GetEnvironmentVariable("PATH");
            // Puts dir first on PATH so the lookup finds the script; PATH is restored in finally
            // even if the call throws.
            Environment.SetEnvironmentVariable("PATH", dir + ":" + path);
            try { Actions.OpenClientRecord("c42"); }
            finally { Environment.SetEnvironmentVariable("PATH", path); }
            // Polls up to 50 times at 100 ms, since the started program runs on its own.
            for (var i = 0; i < 50 && !File.Exists(mark); i++) Thread.Sleep(100);
            Assert.True(File.Exists(mark));
            Directory.Delete(dir, true);
        }
    }
}
