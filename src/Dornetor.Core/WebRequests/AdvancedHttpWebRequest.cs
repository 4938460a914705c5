/*
 * Wraps an HttpWebRequest so callers can set headers, cookies, authorization and a body on one
 * object, then fetch and decode the reply. Headers pass through SetHeader, which routes names
 * HttpWebRequest restricts to their matching properties. The body is held in Content and written
 * only when GetResponse or GetResponseAsync runs. Automatic redirects are off, so those methods
 * follow 3xx replies themselves. Each hop swaps in a cloned request and counts down
 * AllowedRedirections on this instance. The GetResponseAs methods and the static Get and Post
 * helpers open a response, read it and dispose it in one call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;

using Newtonsoft.Json;

namespace Dornetor.WebRequests {
    public class AdvancedHttpWebRequest {
        /// <summary>
        /// Replaced by the clone's request on each followed redirect, so Base and the property
        /// accessors then refer to the latest hop.
        /// </summary>
        HttpWebRequest _WebRequest;
        public HttpWebRequest Base {
            get {
                return _WebRequest;
            }
        }
        /// <summary>
        /// Shared by every response call on this instance. Each followed redirect lowers it, so a
        /// second call gets only what the first left.
        /// </summary>
        int _AllowedRedirections = 5;
        /// <summary>
        /// Body bytes set by SetContent or Clone. When null, nothing is written to the request
        /// stream.
        /// </summary>
        byte[] Content;

        public AdvancedHttpWebRequest(string url, string method = "GET", string acceptEncoding = "gzip, deflate") {
            _WebRequest = (HttpWebRequest)WebRequest.Create(url);
            _WebRequest.Method = method;
            // Off so that the response methods decide for themselves whether to follow a redirect
            // and which credentials go with it.
            _WebRequest.AllowAutoRedirect = false;
            if (!string.IsNullOrEmpty(acceptEncoding)) {
                // The response wrapper unpacks gzip and deflate bodies itself based on
                // ContentEncoding.
                SetHeader("Accept-Encoding", acceptEncoding);
            }
        }

        public string Method {
            get {
                return _WebRequest.Method;
            }
            set {
                _WebRequest.Method = value;
            }
        }

        public int Timeout {
            get {
                return _WebRequest.Timeout;
            }
            set {
                _WebRequest.Timeout = value;
            }
        }

        public override string ToString() {
            return Base?.Address?.ToString();
        }

        /// <summary>
        /// Builds a readable dump for error reports. A GET over HTTP 1.1 starts with "GET
        /// HTTP/1.1", while 1.0 gives "HTTP/1" because a zero minor version is dropped. Then come
        /// the URI, a blank line, Host, and every other header, with trailing newlines trimmed.
        /// </summary>
        public string ToText() {
            var sb = new StringBuilder();
            sb.Append(Base.Method.ToUpper());
            sb.Append(" HTTP/");
            sb.Append(Base.ProtocolVersion.Major);
            if (Base.ProtocolVersion.Minor > 0) {
                sb.Append("." + Base.ProtocolVersion.Minor.ToString());
            }
            sb.AppendLine();
            sb.AppendLine(Base.RequestUri.ToString());
            sb.AppendLine();
            sb.AppendLine("Host: " + Base.Host);

            foreach (string headerKey in Base.Headers.Keys) {
                string key = headerKey.ToLower();
                if (key == "host" || key == "authorization") {
                    continue; // Skip headers that are displayd separately, or that should be removed for security reasons 
                }
                sb.AppendLine(headerKey + ": " + Base.Headers[headerKey]);
            }

            return sb.ToString().TrimEnd();
        }

        public string GetHeader(string key) {
            return _WebRequest.Headers[key];
        }

        /// <summary>
        /// Names are matched lowercased and trimmed. Those HttpWebRequest will not take through its
        /// Headers collection are set through their properties, and all others fall to the default
        /// branch.
        /// </summary>
        public void SetHeader(string key, string value) {
            var lowerKey = key.ToLower().Trim();
            switch (lowerKey) {
                case "accept":
                    _WebRequest.Accept = value;
                    break;

                case "connection":
                    // Keep-Alive, in any letter case, sets KeepAlive; any other value goes to
                    // Connection.
                    if (string.Equals(value, "Keep-Alive", StringComparison.OrdinalIgnoreCase)) {
                        _WebRequest.KeepAlive = true;
                    } else {
                        _WebRequest.Connection = value;
                    }
                    break;

                case "content-length":
                    // long.Parse throws FormatException on a non-numeric value.
                    _WebRequest.ContentLength = long.Parse(value);
                    break;

                case "content-type":
                    _WebRequest.ContentType = value;
                    break;

                case "expect":
                    _WebRequest.Expect = value;
                    break;

                case "date":
                    // DateTime.Parse uses the current culture and throws if the text does not
                    // parse.
                    _WebRequest.Date = DateTime.Parse(value);
                    break;

                case "host":
                    _WebRequest.Host = value;
                    break;

                case "if-modified-since":
                case "if":
                case "modified":
                case "since":
                    _WebRequest.IfModifiedSince = DateTime.Parse(value);
                    break;

                case "range": {
                        // A bare number such as 500 asks for byte 500 to the end. -500 also parses
                        // here and asks for the last 500 bytes.
                        if (long.TryParse(value, out var simpleRange)) {
                            _WebRequest.AddRange(simpleRange);
                            break;
                        }

                        string rangeSpecifier = null;
                        // Splits off a unit prefix: "bytes=0-99,-50" gives the specifier bytes and
                        // the value "0-99,-50". With no prefix, the AddRange overloads without a
                        // specifier are used.
                        var rangeParams = Regex.Match(value.Trim(), @"^(\w+)=(.*)");
                        if (rangeParams.Success) {
                            rangeSpecifier = rangeParams.Groups[1].Value;
                            value = rangeParams.Groups[2].Value;
                        }
                        var pairs = value.Split(',');
                        for (int i = 0; i < pairs.Length; i++) {
                            var pair = pairs[i];
                            // Groups 4 and 5 hold the from and to of "a-b" or "a-". Group 6 holds
                            // a lone number such as -50 when no "from-" part matches. Pairs that
                            // match neither form are skipped.
                            var fromTo = Regex.Match(pair.Trim(), @"^((((\d+)-)(\d+)?)|(-?\d+))");
                            if (fromTo.Success) {
                                if (fromTo.Groups[4].Success) {
                                    // For example, "0-99" adds bytes 0 through 99.
                                    if (fromTo.Groups[5].Success) {
                                        if (rangeSpecifier == null) {
                                            _WebRequest.AddRange(long.Parse(fromTo.Groups[4].Value), long.Parse(fromTo.Groups[5].Value));
                                        } else {
                                            _WebRequest.AddRange(rangeSpecifier, long.Parse(fromTo.Groups[4].Value), long.Parse(fromTo.Groups[5].Value));
                                        }
                                    } else {
                                        // An open end such as "100-" asks for byte 100 to the end.
                                        if (rangeSpecifier == null) {
                                            _WebRequest.AddRange(long.Parse(fromTo.Groups[4].Value));
                                        } else {
                                            _WebRequest.AddRange(rangeSpecifier, long.Parse(fromTo.Groups[4].Value));
                                        }
                                    }
                                } else {
                                    // A suffix such as "-50" passes -50, which AddRange takes as
                                    // the last 50 bytes.
                                    if (rangeSpecifier == null) {
                                        _WebRequest.AddRange(long.Parse(fromTo.Groups[6].Value));
                                    } else {
                                        _WebRequest.AddRange(rangeSpecifier, long.Parse(fromTo.Groups[6].Value));
                                    }
                                }
                            }
                        }
                    }
                    break;

                case "referer":
                    _WebRequest.Referer = value;
                    break;

                case "transfer-encoding":
                    // SendChunked must be true before TransferEncoding is set, or the setter
                    // throws.
                    _WebRequest.SendChunked = true;
                    _WebRequest.TransferEncoding = value;
                    break;

                case "user-agent":
                    _WebRequest.UserAgent = value;
                    break;

                default:
                    // Uses the key exactly as given. Setting the same name again replaces the
                    // earlier value rather than adding a second one.
                    _WebRequest.Headers[key] = value;
                    break;
            }
        }

        public string UserAgent {
            get {
                return _WebRequest.UserAgent;
            }
            set {
                SetHeader("User-Agent", value);
            }
        }

        /// <summary>
        /// An existing container is kept, so cookies added earlier remain.
        /// </summary>
        public void SetCookies(Dictionary<string, string> cookies) {
            if (_WebRequest.CookieContainer == null) {
                _WebRequest.CookieContainer = new CookieContainer();
            }
            foreach (var cookie in cookies) {
                SetCookie(cookie.Key, cookie.Value);
            }
        }

        public void SetCookie(string key, string value) {
            if (_WebRequest.CookieContainer == null) {
                _WebRequest.CookieContainer = new CookieContainer();
            }

            // The cookie is scoped to the request's host and exact path. Clone copies headers
            // only, so cookies in this container do not reach a redirect hop.
            _WebRequest.CookieContainer.Add(new Cookie(
				name: key,
				value: value,
				path: _WebRequest.RequestUri.AbsolutePath,
				domain: _WebRequest.RequestUri.Host
			));
        }

        public void SetAuthorization(string value) {
            SetHeader("Authorization", value);
        }

        public void SetBasicAuthorization(string firstKey, string secondKey = null) {
            // A null secondKey concatenates as empty, giving "user:". For "a" and "b" the header
            // is "Basic YTpi", the Base64 of the UTF-8 bytes of "a:b".
            SetHeader("Authorization", "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(firstKey + ":" + secondKey)));
        }

        public void SetDigestAuthorization(string userName, string password) {
            // Sets no header. HttpWebRequest answers the server's challenge with these
            // credentials. Clone does not copy them to a redirect hop.
            _WebRequest.Credentials = new NetworkCredential(userName, password);
        }

        public void SetOAuth10Authorization(IEnumerable<KeyValuePair<string, string>> parameters) {
            // Each key and value is URL-encoded and the value quoted, and the pairs are joined
            // with a comma and a space. The pair (name, "x y") yields name="x+y".
            SetHeader("Authorization", "OAuth " + string.Join(", ", parameters.Select(param => WebUtility.UrlEncode(param.Key) + "=\"" + WebUtility.UrlEncode(param.Value) + "\"")));
        }

        public void SetBearerAuthorization(string accessToken) {
            SetHeader("Authorization", "Bearer " + accessToken);
        }

        /// <summary>
        /// A null contentType keeps any type set earlier. ContentLength is fixed now from the
        /// array, and the bytes are held until a response method writes them.
        /// </summary>
        public void SetContent(string contentType, byte[] content) {
            if (contentType != null) {
                _WebRequest.ContentType = contentType;
            }
            _WebRequest.ContentLength = content.Length;
            Content = content;
        }

        public void SetContent(string contentType, string content) {
            SetContent(contentType, UTF8Encoding.UTF8.GetBytes(content));
        }

        /// <summary>
        /// Declares an empty body with zero length and leaves the Content field as it is.
        /// </summary>
        public void SetContent(string contentType) {
            if (contentType != null) {
                _WebRequest.ContentType = contentType;
            }
            _WebRequest.ContentLength = 0;
        }

        public void SetContentAsJson(object content) {
            // Serialized with Newtonsoft's default settings and sent as UTF-8.
            SetContent("application/json", JsonConvert.SerializeObject(content));
        }

        /// <summary>
        /// Builds a multipart/form-data body in memory: one part per formData entry, with its value
        /// formatted by string.Format, then a part named file with the given file name and type
        /// application/octet-stream, then the closing boundary. The boundary comes from the clock's
        /// ticks in hex. fileStream is read from its current position to its end and is not
        /// disposed here.
        /// </summary>
        public void SetMultiPartFileContent(Dictionary<string, object> formData, string fileName, Stream fileStream) {
            var boundary = "----------------------------" + DateTime.Now.Ticks.ToString("x");
            byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("\r\n" + "--" + boundary + "\r\n");
            byte[] trailer = System.Text.Encoding.ASCII.GetBytes("\r\n" + "--" + boundary + "--");
            // Each field part starts with CRLF and then --boundary, so the body opens with a CRLF
            // before the first boundary.
            string formdataTemplate = "\r\n" + "--" + boundary + "\r\n" + "Content-Disposition: form-data; name=\"{0}\";" + "\r\n" + "\r\n" + "{1}";
            using (MemoryStream requestStream = new MemoryStream()) {
                foreach (var httpPostedParam in formData) {
                    string formitem = string.Format(formdataTemplate, httpPostedParam.Key, httpPostedParam.Value);
                    byte[] formitembytes = System.Text.Encoding.UTF8.GetBytes(formitem);
                    requestStream.Write(formitembytes, 0, formitembytes.Length);
                }

                // The file part writes its own boundary, because the template above puts
                // boundaries only before form fields.
                requestStream.Write(boundarybytes, 0, boundarybytes.Length);
                string headerTemplate = "Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\"" + "\r\n" + "Content-Type: application/octet-stream" + "\r\n" + "\r\n";
                string header = string.Format(headerTemplate, "file", fileName);
                byte[] headerbytes = System.Text.Encoding.UTF8.GetBytes(header);
                requestStream.Write(headerbytes, 0, headerbytes.Length);

                var buffer = new byte[81920];
                int bytesRead = 0;
                while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) != 0) {
                    requestStream.Write(buffer, 0, bytesRead);
                }

                requestStream.Write(trailer, 0, trailer.Length);

                // ToArray copies the buffered body before the MemoryStream is disposed.
                SetContent("multipart/form-data; boundary=" + boundary, requestStream.ToArray());
            }
        }

        /// <summary>
        /// Sends the request and discards the reply unread. Redirects are still followed, and error
        /// statuses still throw a WebException.
        /// </summary>
        public void Send() {
            using (var response = GetResponse()) {
                // Nothing here...
            }
        }

        public AdvancedHttpWebResponse GetResponse() {
            // The body must be written before GetResponse, since opening the request stream starts
            // the request.
            if (Content != null) {
                using (var requestStream = _WebRequest.GetRequestStream()) {
                    requestStream.Write(Content, 0, Content.Length);
                }
            }
            try {
                var httpWebResponse = (HttpWebResponse)_WebRequest.GetResponse();
                // Only these statuses are followed. Any other status, a redirect with no Location,
                // or a redirect with none left is returned as is.
                if (new int[] { 301, 302, 303, 307, 308 }.Contains((int)httpWebResponse.StatusCode)) {
                    if (!string.IsNullOrWhiteSpace(httpWebResponse.Headers["Location"]) && _AllowedRedirections > 0) {
                        var location = httpWebResponse.Headers["Location"];
                        // A relative location is resolved against the old address, keeping its
                        // scheme, host and port.
                        location = new Uri(httpWebResponse.ResponseUri, location).AbsoluteUri;
                        var previousUri = _WebRequest.RequestUri;
                        // The hop keeps the method and the copied headers. Host is not carried
                        // over because a new URL is given.
                        var newRequest = Clone(location, copyContent: false);
                        // Authorization and Cookie headers are dropped when the host changes or
                        // the scheme falls from https to http.
                        if (!KeepsCredentials(previousUri, newRequest._WebRequest.RequestUri)) {
                            newRequest._WebRequest.Headers.Remove("Authorization");
                            newRequest._WebRequest.Headers.Remove("Cookie");
                        }
                        // After the swap, Base, ToText and later calls refer to the new address.
                        _WebRequest = newRequest._WebRequest;
                        // The redirect response is disposed before recursing, because only the
                        // final response is handed back.
                        httpWebResponse.Dispose();
                        _AllowedRedirections--;
                        // Recursion ends because each hop lowers the counter. With 5 allowed, a
                        // sixth redirect response is returned to the caller.
                        return GetResponse();
                    }
                }
                return new AdvancedHttpWebResponse(httpWebResponse);
            } catch (WebException ex) {
                try {
                    // Attaches the request dump to the exception. Any failure while building it is
                    // swallowed, so the original WebException still propagates, and throw keeps
                    // its stack.
                    ex.Data["Request"] = this.ToText();
                } catch (Exception) {
                }
                throw;
            }
        }

        /// <summary>
        /// Opens a response, reads it as text and disposes it. The other GetResponseAs methods
        /// follow the same pattern.
        /// </summary>
        public string GetResponseAsText() {
            using (var response = GetResponse()) {
                return response.GetResponseAsText();
            }
        }

        public object GetResponseAsObject() {
            using (var response = GetResponse()) {
                return response.GetResponseAsObject();
            }
        }

        public object GetResponseAsJsonObject() {
            using (var response = GetResponse()) {
                return response.GetResponseAsJsonObject();
            }
        }

        public T GetResponseAs<T>() {
            using (var response = GetResponse()) {
                return response.GetResponseAs<T>();
            }
        }

        /// <summary>
        /// Follows the same flow as GetResponse with asynchronous stream and response calls, and
        /// shares the redirection counter with the synchronous path.
        /// </summary>
        public async Task<AdvancedHttpWebResponse> GetResponseAsync() {
            if (Content != null) {
                using (var requestStream = await _WebRequest.GetRequestStreamAsync().DoNotCaptureContext()) {
                    await requestStream.WriteAsync(Content, 0, Content.Length).DoNotCaptureContext();
                }
            }
            try {
                var httpWebResponse = (HttpWebResponse)await _WebRequest.GetResponseAsync().DoNotCaptureContext();
                if (new int[] { 301, 302, 303, 307, 308 }.Contains((int)httpWebResponse.StatusCode)) {
                    if (!string.IsNullOrWhiteSpace(httpWebResponse.Headers["Location"]) && _AllowedRedirections > 0) {
                        var location = httpWebResponse.Headers["Location"];
                        location = new Uri(httpWebResponse.ResponseUri, location).AbsoluteUri;
                        var previousUri = _WebRequest.RequestUri;
                        var newRequest = Clone(location, copyContent: false);
                        if (!KeepsCredentials(previousUri, newRequest._WebRequest.RequestUri)) {
                            newRequest._WebRequest.Headers.Remove("Authorization");
                            newRequest._WebRequest.Headers.Remove("Cookie");
                        }
                        _WebRequest = newRequest._WebRequest;
                        httpWebResponse.Dispose();
                        _AllowedRedirections--;
                        return await GetResponseAsync().DoNotCaptureContext();
                    }
                }
                return new AdvancedHttpWebResponse(httpWebResponse);
            } catch (WebException ex) {
                try {
                    ex.Data["Request"] = this.ToText();
                } catch (Exception) {
                }
                throw;
            }
        }

        /// <summary>
        /// True only when the hosts match ignoring case and the move is not from https to http. A
        /// port change alone, or a move from http to https, still keeps credentials.
        /// </summary>
        private static bool KeepsCredentials(Uri from, Uri to) {
            return string.Equals(from.Host, to.Host, StringComparison.OrdinalIgnoreCase)
                && !(from.Scheme == Uri.UriSchemeHttps && to.Scheme != Uri.UriSchemeHttps);
        }

        public async Task SendAsync() {
            using (var response = await GetResponseAsync().DoNotCaptureContext()) {
                // Nothing here.
            }
        }

        public async Task<string> GetResponseAsTextAsync() {
            using (var response = await GetResponseAsync().DoNotCaptureContext()) {
                return await response.GetResponseAsTextAsync().DoNotCaptureContext();
            }
        }

        public async Task<object> GetResponseAsObjectAsync() {
            using (var response = await GetResponseAsync().DoNotCaptureContext()) {
                return await response.GetResponseAsObjectAsync().DoNotCaptureContext();
            }
        }

        public async Task<object> GetResponseAsJsonObjectAsync() {
            using (var response = await GetResponseAsync().DoNotCaptureContext()) {
                return await response.GetResponseAsJsonObjectAsync().DoNotCaptureContext();
            }
        }

        public async Task<T> GetResponseAsAsync<T>() {
            using (var response = await GetResponseAsync().DoNotCaptureContext()) {
                return await response.GetResponseAsAsync<T>().DoNotCaptureContext();
            }
        }

        public int AllowedRedirections {
            get {
                return _AllowedRedirections;
            }
            set {
                // Negative values are clamped to 0, which turns redirect following off.
                _AllowedRedirections = Math.Max(value, 0);
            }
        }

        /// <summary>
        /// Creates a fresh request with the same Method, at newUrl when given, and replays every
        /// header through SetHeader so restricted names reach their properties again. A header that
        /// throws is skipped on its own. The constructor's default Accept-Encoding is set first and
        /// then overwritten by a copied value.
        /// </summary>
        public AdvancedHttpWebRequest Clone(string newUrl = null, bool copyContent = true) {
            var newRequest = new AdvancedHttpWebRequest(newUrl ?? _WebRequest.RequestUri.ToString(), Method);
            foreach (var key in _WebRequest.Headers.AllKeys) {
                try {
                    if (key.ToLower() == "host") {
                        // Host is carried over only when the URL is unchanged. With a new URL, the
                        // host from the constructor stands.
                        if (string.IsNullOrWhiteSpace(newUrl)) {
                            newRequest.SetHeader(key, _WebRequest.Headers[key]);
                        }
                        // Copying Host creates complications
                    } else {
                        newRequest.SetHeader(key, _WebRequest.Headers[key]);
                    }
                } catch (Exception) {
                    // Host header for example is copied by the constructor and cannot be set again.
                }
            }

            if (copyContent && Content != null) {
                // LINQ ToArray makes a separate array, so later changes to one body do not show in
                // the other.
                newRequest.Content = Content.ToArray();
            }
            return newRequest;
        }

        public static object GetAsObject(string url) {
            // The synchronous helpers block on their async versions with GetAwaiter().GetResult(),
            // so exceptions surface unwrapped.
            return GetAsObjectAsync(url).GetAwaiter().GetResult();
        }

        public static object GetAsJsonObject(string url) {
            return GetAsJsonObjectAsync(url).GetAwaiter().GetResult();
        }

        public static string GetAsText(string url) {
            return GetAsTextAsync(url).GetAwaiter().GetResult();
        }

        public static void Post(string url) {
            PostAsync(url).GetAwaiter().GetResult();
        }

        public static void Post(string url, string contentType, byte[] content) {
            PostAsync(url, contentType, content).GetAwaiter().GetResult();
        }

        public static async Task<object> GetAsObjectAsync(string url) {
            var httpWebRequest = new AdvancedHttpWebRequest(url, "GET");
            return await httpWebRequest.GetResponseAsObjectAsync().DoNotCaptureContext();
        }

        public static async Task<object> GetAsJsonObjectAsync(string url) {
            var httpWebRequest = new AdvancedHttpWebRequest(url, "GET");
            return await httpWebRequest.GetResponseAsJsonObjectAsync().DoNotCaptureContext();
        }

        public static async Task<string> GetAsTextAsync(string url) {
            var httpWebRequest = new AdvancedHttpWebRequest(url, "GET");
            return await httpWebRequest.GetResponseAsTextAsync().DoNotCaptureContext();
        }

        public static async Task PostAsync(string url) {
            var httpWebRequest = new AdvancedHttpWebRequest(url, "POST");
            // Posts with no body. SendAsync disposes the response unread.
            await httpWebRequest.SendAsync().DoNotCaptureContext();
        }

        public static async Task PostAsync(string url, string contentType, byte[] content) {
            var httpWebRequest = new AdvancedHttpWebRequest(url, "POST");
            httpWebRequest.SetContent(contentType, content);
            await httpWebRequest.SendAsync().DoNotCaptureContext();
        }
    }
}
