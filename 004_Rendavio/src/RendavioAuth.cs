/*
 * Keeps a Rendavio API key and base URL, logs in when needed, and sends GET, POST, multipart image
 * POST and DELETE requests with a bearer token. Each authenticated request calls GetJwt first.
 * GetJwt logs in when there is no auth object yet, or when the current token is within ten minutes
 * of expiry. LogIn posts the key without an auth header, stores the token and user record, then
 * compares the local clock with the server clock through TimeOk. While TimeOk runs, _checkingTime
 * blocks any refresh. If the clocks differ too much, the auth object is cleared and login throws.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using Newtonsoft.Json;

namespace Rendavio
{
    public class RendavioAuth
    {
        /// <summary>
        /// Null until the first successful login, and set back to null when the clock check fails.
        /// </summary>
        private AuthObjectDef _authObject;

        public AuthObjectDef AuthObject
        {
            get
            {
                // Reading this property can trigger a network login or refresh.
                GetJwt();
                return _authObject;
            }
        }

        public string RendavioUrl { get; set; }

        private readonly string _apiKey;
        /// <summary>
        /// Ten minutes before the token's stated expiry, GetJwt stops trusting it and logs in
        /// again.
        /// </summary>
        private readonly TimeSpan _jwtRefreshBefore = new TimeSpan(0, 10, 0);
        /// <summary>
        /// True only while LogIn's own TimeOk call runs, so GetJwt hands out the new token without
        /// starting a nested login.
        /// </summary>
        private bool _checkingTime;

        public RendavioAuth(string url, string apiKey)
        {
            RendavioUrl = url;
            _apiKey = apiKey;
        }

        public void LogIn()
        {
            var body = $"apiKey={_apiKey}";
            // The auth header is off because there is no token yet. With it on, GetJwt would call
            // LogIn again.
            var responseBody = HttpPost("/login", body, "x-www-form-urlencoded", false);
            _authObject = JsonConvert.DeserializeObject<AuthObjectDef>(responseBody);
            bool timeOk;
            _checkingTime = true; // TimeOk's request uses the new token as it is, however near its expiry
            try { timeOk = TimeOk(); }
            finally { _checkingTime = false; }
            // Clearing the auth object makes the next request repeat the full login and clock
            // check.
            if (!timeOk)
            {
                _authObject = null;
                throw new Exception("Time or timezone incorrect on this pc. Check your settings and retry.");
            }
        }

        public bool TimeOk()
        {
            var response = HttpGet("/api/system/current-time");
            // Splitting a flat reply such as {"key":"value"} on quotes gives the pieces {, key, :,
            // value, so index 3 is the first string value.
            var parts = response.Split('"');
            var serverTimeText = parts[3];
            var serverTimeUtc = DateTime.Parse(serverTimeText).ToUniversalTime();
            var nowUtc = DateTime.UtcNow;
            // Duration makes the gap absolute, so a server 14 minutes ahead or behind passes and
            // one 16 minutes off fails.
            return (serverTimeUtc - nowUtc).Duration() < new TimeSpan(0, 15, 0);
        }

        /// <summary>
        /// A value already of Utc kind comes back unchanged.
        /// </summary>
        private DateTime LocalToUtc(DateTime input)
        {
            return input.ToUniversalTime(); // a value of unspecified kind counts as local
        }

        private string GetJwt()
        {
            if (_authObject == null)
            {
                // not logged in yet
                LogIn();
            }
            else
            {
                // already have an auth object, however its expiry could be near.
                var expireTimeUtc = LocalToUtc(_authObject.user.jwtExpiry);
                // An expiry of 12:00 UTC gives a refresh point of 11:50 UTC.
                var refreshTimeUtc = expireTimeUtc.Subtract(_jwtRefreshBefore);
                if (DateTime.UtcNow > refreshTimeUtc && !_checkingTime) LogIn(); // refresh time has passed - time to get a new one
            }
            return _authObject?.jwt;
        }

        public string HttpGet(string uriWithoutRoot)
        {
            var uri = RendavioUrl + uriWithoutRoot;

            var result = "";

            var request = WebRequest.Create(uri);
            // The token is fetched before sending, so this call may first log in. GetResponse
            // throws a WebException for error statuses, and here that exception reaches the caller
            // as it is.
            request.Headers.Add("authorization", "Bearer " + GetJwt());
            using (var response = request.GetResponse())
            {
                var stream = response.GetResponseStream();
                if (stream != null)
                {
                    using (var sr = new StreamReader(stream))
                    {
                        result = sr.ReadToEnd();
                        sr.Close();
                    }
                }
                response.Close();
            }
            return result;
        }

        /// <summary>
        /// Unlike HttpGet, this method turns network and HTTP failures into ApplicationException
        /// with a readable message.
        /// </summary>
        public string HttpPost(string uriWithoutRoot, string body, string mediaType = "x-www-form-urlencoded", bool useAuthHeader = true)
        {
            try
            {
                var uri = RendavioUrl + uriWithoutRoot;

                var request = WebRequest.Create(uri);

                if (useAuthHeader)
                    request.Headers.Add("Authorization", "Bearer " + GetJwt());

                request.ContentType = $"application/{mediaType}";
                request.Method = "POST";

                var byteArray = Encoding.UTF8.GetBytes(body);
                // The length is the UTF-8 byte count, which differs from the string length when a
                // character takes more than one byte.
                request.ContentLength = byteArray.Length;
                using (var dataStream = request.GetRequestStream())
                {
                    dataStream.Write(byteArray, 0, byteArray.Length);
                }
                using (var response = request.GetResponse())
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        return reader.ReadToEnd().Trim();
                    }
                }
            }
            catch (WebException ex)
            {
                // A protocol error with a response means the server answered with an error status.
                // A 404 gets a short message, and other statuses include the response body.
                if (ex.Status == WebExceptionStatus.ProtocolError && ex.Response != null)
                {
                    var resp = (HttpWebResponse)ex.Response;
                    if (resp.StatusCode == HttpStatusCode.NotFound)
                    {
                        resp.Close();
                        throw new ApplicationException($"Unable to find {uriWithoutRoot}");
                    }
                    using (var reader = new StreamReader(resp.GetResponseStream()))
                    {
                        var details = reader.ReadToEnd().Trim();
                        throw new ApplicationException(
                            $"Unable to use {uriWithoutRoot}, Response code: {resp.StatusCode}, {Environment.NewLine}Message: {details}");
                    }
                }
                // A connect failure means no connection was made. Any other status is reported by
                // name.
                if (ex.Status == WebExceptionStatus.ConnectFailure)
                    throw new ApplicationException("Unable to connect to Rendavio server");
                throw new ApplicationException($"Problem connecting to Rendavio server: {ex.Status}");
            }
        }

        public string HttpPostBytes(string uriWithoutRoot, string fieldName, byte[] bytes)
        {
            var uri = RendavioUrl + uriWithoutRoot;
            using (var client = new HttpClient())
            {
                using (var request = new HttpRequestMessage(HttpMethod.Post, uri))
                {
                    using (var form = new MultipartFormDataContent())
                    {
                        var imgContent = new ByteArrayContent(bytes);
                        imgContent.Headers.ContentType = MediaTypeHeaderValue.Parse("image/jpeg");
                        // The field name and file name are wrapped in quotes for the part's
                        // header. Every upload is labelled image.jpg with type image/jpeg,
                        // whatever the bytes hold.
                        form.Add(imgContent, Quotify(fieldName), Quotify("image.jpg"));

                        request.Headers.Add("authorization", "Bearer " + GetJwt());

                        request.Content = form;
                        // Result blocks the calling thread until the response arrives.
                        var response = client.SendAsync(request).Result;
                        if (!response.IsSuccessStatusCode)
                        {
                            throw new Exception($"Unable to send image: {response.StatusCode}");
                        }
                        var stream = response.Content.ReadAsStreamAsync().Result;
                        using (var reader = new StreamReader(stream))
                        {
                            return reader.ReadToEnd().Trim();
                        }
                    }
                }
            }
        }

        private string Quotify(string s)
        {
            return $"\"{s}\"";
        }

        public void HttpDelete(string uriWithoutRoot)
        {
            var uri = RendavioUrl + uriWithoutRoot;

            var request = WebRequest.Create(uri);
            request.Headers.Add("authorization", "Bearer " + GetJwt());
            request.Method = "DELETE";
            using (var response = (HttpWebResponse)request.GetResponse())
            {
                // Any status outside 200 to 299 that reaches here raises an exception, so the
                // method only returns after a success status.
                if ((int)response.StatusCode < 200 || (int)response.StatusCode > 299)
                    throw new Exception("Delete response code: " + response.StatusCode.ToString());
            }
        }

        /// <summary>
        /// Newtonsoft fills these properties from the login reply, matching JSON keys by property
        /// name.
        /// </summary>
        public class AuthObjectDef
        {
            public string jwt { get; set; }
            public User user { get; set; }

            public class User
            {
                public string _id { get; set; }
                public string displayName { get; set; }
                public DateTime verified { get; set; }
                public string[] roles { get; set; }
                public string currentSite { get; set; }
                /// <summary>
                /// Read through LocalToUtc, so a value without a zone is taken as local time.
                /// </summary>
                public DateTime jwtExpiry { get; set; }
            }
        }
    }
}
