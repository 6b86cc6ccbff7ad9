using System;
using System.Linq;
using System.Net;
using System.Threading;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Rendavio.Tests
{
    [Collection("stand-in")]
    public class RendavioAuthTests
    {
        /// <summary>
        /// A new RendavioAuth for each test, since xUnit makes a new instance of the class for
        /// every test.
        /// </summary>
        readonly RendavioAuth _auth = new RendavioAuth(StandIns.Url, StandIns.Key);

        [Fact]
        public void TheTokenIsReused()
        {
            var jwt = _auth.AuthObject.jwt;
            _auth.HttpGet("/api/sites");
            Assert.Equal(jwt, _auth.AuthObject.jwt);
        }

        [Fact]
        public void TheTokenIsRenewedOnceItsExpiryIsWithinTenMinutes()
        {
            // Tokens of 602 s sit just outside the ten-minute window when issued and inside it
            // after 2.5 s, so the read after the sleep returns a new token.
            var auth = new RendavioAuth(StandIns.ShortTokenUrl, StandIns.Key); // tokens live 10 min 2 s
            var jwt = auth.AuthObject.jwt;
            Assert.Equal(jwt, auth.AuthObject.jwt);
            Thread.Sleep(2500);
            Assert.NotEqual(jwt, auth.AuthObject.jwt);
            auth.HttpGet("/api/sites");
        }

        [Fact]
        public void ATokenLivingUnderTenMinutesIsUsedAfterLogIn()
        {
            // Tokens of 300 s are already inside the ten-minute window when issued; log-in must
            // still give one, and the GET must work with it.
            var auth = new RendavioAuth(StandIns.NearExpiryUrl, StandIns.Key);
            Assert.NotNull(auth.AuthObject.jwt);
            auth.HttpGet("/api/sites");
        }

        [Fact]
        public void LogInFailsWhenTheServersTimeIsOffByMoreThan15Minutes()
        {
            var ex = Assert.Throws<Exception>(() => new RendavioAuth(StandIns.FastClockUrl, StandIns.Key).LogIn());
            Assert.Equal("Time or timezone incorrect on this pc. Check your settings and retry.", ex.Message);
        }

        [Fact]
        public void HttpPostBytesUploadsTheBytes()
        {
            var bytes = new byte[] { 0xFF, 0xD8, 0x00, 0x0D, 0x0A, 0x2D, 0x2D, 0xFF, 0xD9 };
            var id = (string)JObject.Parse(_auth.HttpPostBytes("/api/clients/c1/photo", "photo", bytes))["_id"];
            var upload = StandIns.LastItem();
            Assert.Equal(id, (string)upload["_id"]);
            Assert.Equal("photo", (string)upload["field"]);
            Assert.Equal("image.jpg", (string)upload["fileName"]);
            Assert.Equal(bytes, Convert.FromBase64String((string)upload["bytes"]));
        }

        [Fact]
        public void HttpDeleteRemovesAndAFailingDeleteThrows()
        {
            // Creates an event so that the path exists, deletes it and checks that the newest log
            // record names that path; deleting it again throws WebException.
            var path = "/api/events/" + (string)JObject.Parse(_auth.HttpPost("/api/events", "{\"type\":\"note\"}", "json"))["_id"];
            _auth.HttpDelete(path);
            Assert.Equal(path, (string)JObject.Parse(StandIns.Records().Last())["path"]);
            Assert.Throws<WebException>(() => _auth.HttpDelete(path));
        }

        [Fact]
        public void HttpPostTurnsNotFoundIntoItsMessage() =>
            Assert.Equal("Unable to find /api/nothing", Assert.Throws<ApplicationException>(() => _auth.HttpPost("/api/nothing", "{}", "json")).Message);

        [Fact]
        public void HttpPostTurnsOtherResponsesIntoItsMessage()
        {
            var ex = Assert.Throws<ApplicationException>(() => _auth.HttpPost("/login", "apiKey=wrong-key", useAuthHeader: false));
            // The message carries the path and the status, but not the posted body that holds the
            // key.
            Assert.StartsWith("Unable to use /login, Response code: Unauthorized", ex.Message);
            Assert.DoesNotContain("wrong-key", ex.Message);
        }

        [Fact]
        public void HttpPostWithNoServerSaysSo() =>
            Assert.Equal("Unable to connect to Rendavio server", Assert.Throws<ApplicationException>(() => new RendavioAuth("http://127.0.0.1:1", StandIns.Key).HttpPost("/login", "apiKey=x", useAuthHeader: false)).Message);
    }
}
