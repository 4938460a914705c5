/*
 * Runs the request wrapper against a loopback HTTP server that records each request it receives
 * and answers through a handler lambda. The tests build requests with headers, cookies, several
 * authorization schemes and several kinds of body, then check what the server received. They read
 * responses as text, dynamic objects and typed records, both sync and async, including gzip and
 * deflate bodies. They also follow redirects, clone requests and check what the thrown exceptions
 * carry. Each test starts its own server and disposes it through using.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dornetor.Exceptions;
using Dornetor.WebRequests;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.WebUtilities;
using Microsoft.Net.Http.Headers;
using static Dornetor.Core.Tests.LoopbackHttpServer;

namespace Dornetor.Core.Tests
{
    public class HttpRequestTests
    {
        const string Json = "{\"name\":\"x\",\"n\":2}";

        /// <summary>
        /// Record equality compares name and n by value, so the results of GetResponseAs can be
        /// checked with Assert.Equal against a new Item.
        /// </summary>
        public record Item(string name, int n);

        // Answers /xml with XML, /text with plain text, /missing with 404 and anything else with Json;
        // ?enc=gzip or ?enc=deflate compresses the body.
        static void Content(Request q, HttpResponse r)
        {
            // The 404 returns before any body or content type is set, so the response is empty.
            if (q.Path.StartsWith("/missing")) { r.StatusCode = 404; return; }
            var xml = q.Path.StartsWith("/xml");
            var body = Encoding.UTF8.GetBytes(xml ? "<root><name>x</name><n>2</n></root>" : q.Path.StartsWith("/text") ? "not json" : Json);
            // Everything after enc= is taken as the encoding name, so the parameter has to end the
            // path; any value other than gzip is deflated.
            var enc = q.Path.Contains("enc=") ? q.Path.Substring(q.Path.IndexOf("enc=") + 4) : null;
            if (enc != null)
            {
                var packed = new MemoryStream();
                // Disposing the compressor before ToArray writes its last bytes into packed;
                // ToArray still works on the disposed MemoryStream.
                using (Stream z = enc == "gzip" ? new GZipStream(packed, CompressionLevel.Fastest) : new DeflateStream(packed, CompressionLevel.Fastest)) z.Write(body);
                body = packed.ToArray();
                // The Content-Encoding header names the scheme, and the client's decoding of each
                // compressed path is checked against the plain Json.
                r.Headers.ContentEncoding = enc;
            }
            Reply(r, body, xml ? "application/xml; charset=utf-8" : q.Path.StartsWith("/text") ? "text/plain" : "application/json");
        }

        [Fact]
        public void BuildsARequestAndSendsItsHeaders()
        {
            using var server = new LoopbackHttpServer((q, r) => r.StatusCode = 204);
            var request = new AdvancedHttpWebRequest(server.Url("/h"), "POST");
            request.SetHeader("Accept", "application/json");
            request.SetHeader("Date", "Tue, 01 Apr 2025 10:00:00 GMT");
            request.SetHeader("If-Modified-Since", "Mon, 31 Mar 2025 08:30:00 GMT");
            request.SetHeader("Range", "bytes=0-9, 20-");
            request.SetHeader("Referer", "http://127.0.0.1/from");
            request.SetHeader("Transfer-Encoding", "gzip");
            request.SetHeader("User-Agent", "dornetor-test");
            request.SetHeader("Connection", "keep-alive");
            request.SetHeader("X-Trace", "1");
            request.SetAuthorization("Secret 123");
            request.SetContent("text/plain", "body");
            Assert.Equal("POST", request.Method);
            Assert.Equal("1", request.GetHeader("X-Trace"));
            // ToText prints the method and protocol, the URL, a blank line and then the headers,
            // starting with Host; the \r removal makes the check hold for either line ending, and
            // the authorization value is left out of the text.
            var text = request.ToText();
            Assert.StartsWith("POST HTTP/1.1\n" + server.Url("/h") + "\n\nHost: 127.0.0.1:" + server.Port, text.Replace("\r", ""));
            Assert.Contains("X-Trace: 1", text);
            Assert.DoesNotContain("Secret", text);

            request.Send();
            var got = server.Received.Single().Headers;
            Assert.Equal("application/json", got["Accept"]);
            Assert.Equal("text/plain", got["Content-Type"]);
            Assert.Equal("Tue, 01 Apr 2025 10:00:00 GMT", got["Date"]);
            Assert.Equal("Mon, 31 Mar 2025 08:30:00 GMT", got["If-Modified-Since"]);
            // Range arrives without the space after its comma, and Transfer-Encoding arrives as
            // gzip followed by chunked.
            Assert.Equal("bytes=0-9,20-", got["Range"]);
            Assert.Equal("http://127.0.0.1/from", got["Referer"]);
            Assert.Equal("gzip, chunked", got["Transfer-Encoding"]);
            Assert.Equal("dornetor-test", got["User-Agent"]);
            // Authorization does go out on the wire even though ToText leaves it out.
            Assert.Equal("Secret 123", got["Authorization"]);
            Assert.Equal("body", server.Received.Single().Text);
        }

        [Fact]
        public void SendsCookiesAndEachAuthorizationForm()
        {
            // The handler echoes the Cookie and Authorization headers as cookie|auth; on /digest
            // it first answers 401 with a challenge, then checks the hash in the second request.
            using var server = new LoopbackHttpServer((q, r) =>
            {
                var auth = q.Headers["Authorization"];
                if (q.Path == "/digest")
                {
                    if (auth == null)
                    {
                        r.StatusCode = 401;
                        r.Headers.WWWAuthenticate = "Digest realm=\"r\", nonce=\"n1\", qop=\"auth\", algorithm=MD5";
                        return;
                    }
                    // Splits the Digest header into name/value pairs, quoted or not, so each field
                    // can be read by name.
                    var p = Regex.Matches(auth, "(\\w+)=\"?([^\",]*)\"?").ToDictionary(m => m.Groups[1].Value, m => m.Groups[2].Value);
                    string Md5(string s) => Convert.ToHexStringLower(MD5.HashData(Encoding.UTF8.GetBytes(s)));
                    // Rebuilds the expected hash from realm r, nonce n1 and password pw: MD5 of
                    // HA1:nonce:nc:cnonce:qop:HA2, where HA1 is MD5 of user:realm:password and HA2
                    // is MD5 of method:uri.
                    var expected = Md5($"{Md5(p["username"] + ":r:pw")}:n1:{p["nc"]}:{p["cnonce"]}:{p["qop"]}:{Md5("GET:" + p["uri"])}");
                    auth = p["response"] == expected ? "Digest ok " + p["username"] : "Digest wrong";
                }
                Reply(r, q.Headers["Cookie"] + "|" + auth, "text/plain");
            });
            AdvancedHttpWebRequest New(string path = "/") => new AdvancedHttpWebRequest(server.Url(path));

            var request = New();
            request.SetCookie("a", "1");
            request.SetCookies(new Dictionary<string, string> { ["b"] = "2", ["c"] = "3" });
            // Cookies set singly and from a dictionary are joined with semicolons in the order
            // they were set; the empty text after the bar means no Authorization was sent.
            Assert.Equal("a=1; b=2; c=3|", request.GetResponseAsText());

            request = New();
            request.SetAuthorization("Token abc");
            Assert.Equal("|Token abc", request.GetResponseAsText());

            request = New();
            request.SetBasicAuthorization("user", "pa:ss");
            var basic = request.GetResponseAsText().Split(' ')[1];
            // Basic sends the base64 of user:password, and the colon inside the password survives,
            // as the decoded text shows.
            Assert.Equal("user:pa:ss", Encoding.UTF8.GetString(Convert.FromBase64String(basic)));

            request = New();
            request.SetOAuth10Authorization(new Dictionary<string, string> { ["oauth_consumer_key"] = "key 1", ["oauth_signature"] = "a/b=" });
            // The OAuth values are URL-encoded inside quotes, so the space becomes + and / and =
            // become %2F and %3D, with the pairs joined by a comma and a space.
            Assert.Equal("|OAuth oauth_consumer_key=\"key+1\", oauth_signature=\"a%2Fb%3D\"", request.GetResponseAsText());

            request = New();
            request.SetBearerAuthorization("tok");
            Assert.Equal("|Bearer tok", request.GetResponseAsText());

            request = New("/digest");
            request.SetDigestAuthorization("user", "pw");
            // This only passes if the client answered the 401 with a second request whose hash
            // matched the one rebuilt on the server.
            Assert.Equal("|Digest ok user", request.GetResponseAsText());
        }

        [Fact]
        public void SendsEachKindOfBody()
        {
            using var server = new LoopbackHttpServer((q, r) => r.StatusCode = 204);
            // Post builds a fresh request each time, and Last reads the newest request the server
            // recorded.
            AdvancedHttpWebRequest Post() => new AdvancedHttpWebRequest(server.Url(), "POST");
            LoopbackHttpServer.Request Last() => server.Received.Last();

            var request = Post();
            request.SetContent("application/octet-stream", new byte[] { 0, 1, 255 });
            request.Send();
            // Byte content arrives untouched, including the values 0 and 255.
            Assert.Equal(new byte[] { 0, 1, 255 }, Last().Body);
            Assert.Equal("application/octet-stream", Last().Headers["Content-Type"]);

            request = Post();
            request.SetContent("text/plain; charset=utf-8", "h\u00e9llo");
            request.Send();
            Assert.Equal("h\u00e9llo", Last().Text);

            request = Post();
            request.SetContentAsJson(new { a = 1, b = "x" });
            request.Send();
            // The anonymous object is serialized with its property names as written and no spaces.
            Assert.Equal("{\"a\":1,\"b\":\"x\"}", Last().Text);
            Assert.Equal("application/json", Last().Headers["Content-Type"]);

            request = Post();
            // Giving only a content type sends an empty body with an explicit Content-Length of 0.
            request.SetContent("text/plain");
            request.Send();
            Assert.Equal("0", Last().Headers["Content-Length"]);
            Assert.Empty(Last().Body);

            request = Post();
            // 100000 bytes from a seeded Random make a large file that is the same on every run,
            // so the multipart body can be compared byte for byte.
            var file = new byte[100000];
            new Random(1).NextBytes(file);
            request.SetMultiPartFileContent(new Dictionary<string, object> { ["field"] = "value" }, "data.bin", new MemoryStream(file));
            request.Send();
            // The boundary is read from the Content-Type header and unquoted, then the multipart
            // reader splits the body into sections.
            var boundary = HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(Last().Headers["Content-Type"]).Boundary).Value;
            var reader = new MultipartReader(boundary, new MemoryStream(Last().Body));
            var parts = new List<(ContentDispositionHeaderValue Disposition, string ContentType, byte[] Bytes)>();
            // ReadNextSectionAsync returns null after the last boundary, which ends the loop.
            for (var section = reader.ReadNextSectionAsync().Result; section != null; section = reader.ReadNextSectionAsync().Result)
            {
                var bytes = new MemoryStream();
                section.Body.CopyTo(bytes);
                parts.Add((ContentDispositionHeaderValue.Parse(section.ContentDisposition), section.ContentType, bytes.ToArray()));
            }
            // The form field comes first and the file second; the file part is named file and
            // carries the octet-stream type.
            Assert.Equal(2, parts.Count);
            Assert.Equal("field", parts[0].Disposition.Name.Value);
            Assert.Equal("value", Encoding.UTF8.GetString(parts[0].Bytes));
            Assert.Equal("file", parts[1].Disposition.Name.Value);
            Assert.Equal("data.bin", parts[1].Disposition.FileName.Value);
            Assert.Equal("application/octet-stream", parts[1].ContentType);
            Assert.Equal(file, parts[1].Bytes);
        }

        [Fact]
        public async Task ReadsResponsesInEveryFormAndDecodesGzipAndDeflate()
        {
            using var server = new LoopbackHttpServer(Content);
            AdvancedHttpWebRequest New(string path) => new AdvancedHttpWebRequest(server.Url(path));

            // Send ignores the Json body; the count at the end checks that both sends reached the
            // server.
            New("/send").Send();
            using (var response = New("/json").GetResponse())
            {
                Assert.Equal(HttpStatusCode.OK, response.StatusCode);
                Assert.Equal(Json, response.GetResponseAsText());
            }
            Assert.Equal(Json, New("/json?enc=gzip").GetResponseAsText());
            // Deflated JSON is read into a dynamic object whose members are the JSON keys.
            dynamic json = New("/json?enc=deflate").GetResponseAsObject();
            Assert.Equal("x", (string)json.name);
            // XML is read into a dynamic object keyed by element names, with the values as
            // strings.
            dynamic xml = New("/xml").GetResponseAsObject();
            Assert.Equal("2", (string)xml.root.n);
            dynamic jsonObject = New("/json").GetResponseAsJsonObject();
            // The JSON-object form gives numbers back as long, so n is compared with 2L.
            Assert.Equal(2L, (long)jsonObject.n);
            Assert.Equal(new Item("x", 2), New("/json").GetResponseAs<Item>());

            await New("/send").SendAsync();
            using (var response = await New("/json?enc=deflate").GetResponseAsync())
            {
                Assert.Equal(Json, await response.GetResponseAsTextAsync());
            }
            Assert.Equal(Json, await New("/json").GetResponseAsTextAsync());
            dynamic asyncXml = await New("/xml?enc=gzip").GetResponseAsObjectAsync();
            Assert.Equal("x", (string)asyncXml.root.name);
            dynamic asyncJsonObject = await New("/json?enc=gzip").GetResponseAsJsonObjectAsync();
            Assert.Equal("x", (string)asyncJsonObject.name);
            Assert.Equal(new Item("x", 2), await New("/json?enc=deflate").GetResponseAsAsync<Item>());
            Assert.Equal(2, server.Received.Count(q => q.Path == "/send"));
        }

        [Fact]
        public async Task FollowsRedirectsByHandAndClones()
        {
            // server is declared before it is assigned so the handler can call server.Url for the
            // redirect to another host.
            LoopbackHttpServer server = null;
            server = new LoopbackHttpServer((q, r) =>
            {
                // /to-path redirects within the same host, /to-other-host to the same port under
                // localhost, and /loop to itself; any other path echoes the method, host,
                // Authorization, X-Trace and body.
                var location = q.Path == "/to-path" ? "/end" : q.Path == "/to-other-host" ? server.Url("/end", "localhost") : q.Path == "/loop" ? "/loop" : null;
                if (location != null)
                {
                    r.StatusCode = 302;
                    r.Headers.Location = location;
                    return;
                }
                Reply(r, q.Method + " " + q.Host + " " + q.Headers["Authorization"] + " " + q.Headers["X-Trace"] + " " + q.Text, "text/plain");
            });
            using var _ = server;
            AdvancedHttpWebRequest New(string path) { var request = new AdvancedHttpWebRequest(server.Url(path)); request.SetBearerAuthorization("t"); return request; }

            // A redirect within the host keeps the bearer token; a redirect to another host drops
            // it, as the empty fields after localhost show.
            Assert.Equal("GET 127.0.0.1 Bearer t  ", New("/to-path").GetResponseAsText());
            Assert.Equal("GET 127.0.0.1 Bearer t  ", await New("/to-path").GetResponseAsTextAsync());
            Assert.Equal("GET localhost   ", New("/to-other-host").GetResponseAsText());
            Assert.Equal("GET localhost   ", await New("/to-other-host").GetResponseAsTextAsync());

            // With two redirections allowed, the first request and two follow-ups reach /loop, and
            // the third 302 comes back as the response rather than an exception.
            var loop = New("/loop");
            loop.AllowedRedirections = 2;
            using (var response = loop.GetResponse())
            {
                Assert.Equal(HttpStatusCode.Found, response.StatusCode);
            }
            Assert.Equal(3, server.Received.Count(q => q.Path == "/loop"));

            var original = New("/end");
            original.Method = "PUT";
            original.SetHeader("X-Trace", "1");
            original.SetContent("text/plain", "body");
            // Both clones keep the method, header, token and body; the clone given a URL sends
            // them to localhost instead.
            var clone = original.Clone();
            var moved = original.Clone(server.Url("/end", "localhost"));
            Assert.Equal("PUT 127.0.0.1 Bearer t 1 body", original.GetResponseAsText());
            Assert.Equal("PUT 127.0.0.1 Bearer t 1 body", clone.GetResponseAsText());
            Assert.Equal("PUT localhost Bearer t 1 body", moved.GetResponseAsText());
        }

        [Fact]
        public async Task StaticHelpersGetAndPost()
        {
            using var server = new LoopbackHttpServer(Content);

            // The static helpers make a one-off GET and decode compressed bodies just as the
            // instance methods do.
            Assert.Equal(Json, AdvancedHttpWebRequest.GetAsText(server.Url("/json?enc=gzip")));
            Assert.Equal(Json, await AdvancedHttpWebRequest.GetAsTextAsync(server.Url("/json")));
            dynamic xml = AdvancedHttpWebRequest.GetAsObject(server.Url("/xml"));
            Assert.Equal("x", (string)xml.root.name);
            dynamic json = await AdvancedHttpWebRequest.GetAsObjectAsync(server.Url("/json"));
            Assert.Equal("x", (string)json.name);
            dynamic jsonObject = AdvancedHttpWebRequest.GetAsJsonObject(server.Url("/json"));
            Assert.Equal(2L, (long)jsonObject.n);
            dynamic asyncJsonObject = await AdvancedHttpWebRequest.GetAsJsonObjectAsync(server.Url("/json?enc=deflate"));
            Assert.Equal(2L, (long)asyncJsonObject.n);

            AdvancedHttpWebRequest.Post(server.Url("/post1"));
            AdvancedHttpWebRequest.Post(server.Url("/post2"), "text/plain", Encoding.UTF8.GetBytes("two"));
            await AdvancedHttpWebRequest.PostAsync(server.Url("/post3"));
            await AdvancedHttpWebRequest.PostAsync(server.Url("/post4"), "text/plain", Encoding.UTF8.GetBytes("four"));
            // Sorting by path gives the posts a fixed order; posts sent without content arrive
            // with an empty body.
            var posts = server.Received.Where(q => q.Method == "POST").OrderBy(q => q.Path).Select(q => q.Path + ":" + q.Text);
            Assert.Equal(new[] { "/post1:", "/post2:two", "/post3:", "/post4:four" }, posts);
        }

        [Fact]
        public async Task ErrorsCarryTheRequestOrTheText()
        {
            using var server = new LoopbackHttpServer(Content);
            var url = server.Url("/missing");

            // A 404 is thrown as a WebException that still carries the response with its status,
            // and whose Data["Request"] holds the request text, starting with the method line and
            // the URL.
            var ex = Assert.Throws<WebException>(() => new AdvancedHttpWebRequest(url).Send());
            Assert.Equal(HttpStatusCode.NotFound, ((HttpWebResponse)ex.Response).StatusCode);
            Assert.StartsWith("GET HTTP/1.1" + Environment.NewLine + url, (string)ex.Data["Request"]);
            ex = await Assert.ThrowsAsync<WebException>(() => new AdvancedHttpWebRequest(url).SendAsync());
            Assert.StartsWith("GET HTTP/1.1" + Environment.NewLine + url, (string)ex.Data["Request"]);

            // A body that cannot be parsed raises the library's own exception with the raw text in
            // Data["String"], for both the sync and the async call.
            var notJson = Assert.Throws<DornetorException>(() => new AdvancedHttpWebRequest(server.Url("/text")).GetResponseAsObject());
            Assert.Equal("not json", notJson.Data["String"]);
            notJson = await Assert.ThrowsAsync<DornetorException>(() => new AdvancedHttpWebRequest(server.Url("/text")).GetResponseAsAsync<Item>());
            Assert.Equal("not json", notJson.Data["String"]);
        }
    }
}
