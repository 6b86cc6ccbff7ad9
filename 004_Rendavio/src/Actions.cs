/*
 * Posts SMS events to a Rendavio server and checks the connection, using a RendavioAuth instance
 * that handles login and the token for each request. The constructor works out the base URL once
 * and passes it with the API key to RendavioAuth. No network call happens until the first request.
 * SendSms builds an anonymous event, serializes it with JsonSerialize and posts it to /api/events
 * with the bearer header. OpenClientRecord is static and only opens a browser URL, so it needs no
 * key or login.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Rendavio
{
    public class Actions
    {
        private readonly RendavioAuth _rendavioAuth;

        public Actions(string apiKey, bool testMode = false)
        {
            var uri = GetUri(testMode);
            _rendavioAuth = new RendavioAuth(uri, apiKey);
        }

        private static string GetUri(bool testMode)
        {
            // A non-empty RendavioUrl app setting always wins over testMode. Only a missing or
            // empty setting falls back to the built-in addresses.
            if (ConfigurationManager.AppSettings["RendavioUrl"] is string url && url != "") return url;
            return testMode ? "http://172.16.1.22:3000" : "https://app.rendavio.example";
        }

        public static void OpenClientRecord(string clientId, bool testMode = false)
        {
            var uri = GetUri(testMode);
            // The URL is handed to the shell to open, and no token or credentials go with it.
            Process.Start($"{uri}/clients/{clientId}");
        }

        public void SendSms(string clientId, string knownAs, string lastName, string number, string body)
        {
            var evt = new
            {
                clientIds = string.IsNullOrEmpty(clientId) ? new string[0] : new[] { clientId },
                type = "sms",
                info = body,
                direction = "send",
                title = Truncate(body, 120),
                tag = "Needs Admin Triage",
                number = FormatTo(knownAs, lastName, number)
            };
            // Null values are dropped, so a null body removes both info and title from the JSON,
            // because Truncate returns null for null.
            var json = JsonSerialize(evt);
            _rendavioAuth.HttpPost("/api/events", json, "json", true);
        }

        public string TestConnection()
        {
            try
            {
                _rendavioAuth.HttpGet("/api/sites");
                // Reading AuthObject calls GetJwt again, which can log in anew if the token is
                // near expiry. Any failure from login, the clock check or the request makes this
                // method return null.
                return _rendavioAuth.AuthObject.user.displayName;
            }
            catch (Exception)
            {
                return null;
            }
        }

        private static string JsonSerialize(object obj)
        {
            var settings = new JsonSerializerSettings()
            {
                NullValueHandling = NullValueHandling.Ignore,
                ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                Formatting = Formatting.None,
                Converters = new System.Collections.Generic.List<JsonConverter>()
                {
                    new IsoDateTimeConverter()
                    {
                        // Writes milliseconds and the zone offset (K) after the seconds.
                        DateTimeFormat = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffK"
                    }
                }
            };
            return JsonConvert.SerializeObject(obj, settings);
        }

        private string FormatTo(string knownAs, string lastName, string number)
        {
            // knownAs "Ann", lastName "Lee", number "555" gives "Ann Lee <555>". A null part
            // becomes empty text, as in " Lee <555>".
            return $"{knownAs} {lastName} <{number}>";
        }

        private static string Truncate(string value, int maxLength)
        {
            if (string.IsNullOrEmpty(value)) return value;
            return value.Length <= maxLength ? value : value.Substring(0, maxLength);
        }
    }
}
