/*
 * Wraps an HttpWebResponse and turns its body into a stream, text, a dynamic JSON object or a
 * typed object. GetResponseStream opens the body once and, for gzip or deflate content encoding,
 * layers a decompressing stream over it. GetResponseStreamReader caches a reader over that stream,
 * and the text method reads through it. Every object and typed method starts from that text.
 * Unless keepOpen is true, reading disposes the streams in a finally block, and Dispose also
 * releases the wrapped response.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Threading.Tasks;

using Dornetor.Exceptions;
using Dornetor.Json;

using Newtonsoft.Json;

namespace Dornetor.WebRequests {
    public class AdvancedHttpWebResponse : IDisposable {
        HttpWebResponse _HttpWebResponse;
        public HttpWebResponse Base {
            get {
                return _HttpWebResponse;
            }
        }
        /// <summary>
        /// The raw, possibly compressed, body stream. It is opened lazily and shared by the
        /// decompressor and the reader above it.
        /// </summary>
        Stream _ResponseStream;
        Stream _DecompressStream;
        StreamReader _ResponseStreamReader;

        public enum Serializer {
            JavascriptSerializer,
            NewtonSoft,
        }

        public AdvancedHttpWebResponse(HttpWebResponse response) {
            _HttpWebResponse = response;
        }

        public long ContentLength {
            get {
                return _HttpWebResponse.ContentLength;
            }
        }

        public HttpStatusCode StatusCode {
            get {
                return _HttpWebResponse.StatusCode;
            }
        }

        public string StatusDescription {
            get {
                return _HttpWebResponse.StatusDescription;
            }
        }

        public Stream GetResponseStream() {
            if (_ResponseStream == null) {
                _ResponseStream = _HttpWebResponse.GetResponseStream();
                if (_DecompressStream == null) {
                    // Matched exactly, so only lowercase gzip or deflate is unpacked. Any other
                    // encoding returns the raw stream.
                    switch (_HttpWebResponse.ContentEncoding) {
                        case "gzip":
                            _DecompressStream = new GZipStream(_ResponseStream, CompressionMode.Decompress);
                            break;
                        case "deflate":
                            _DecompressStream = new DeflateStream(_ResponseStream, CompressionMode.Decompress);
                            break;
                    }
                }
            }
            return _DecompressStream ?? _ResponseStream;
        }

        public StreamReader GetResponseStreamReader() {
            if (_ResponseStreamReader == null) {
                // StreamReader decodes as UTF-8 by default, and a byte order mark switches the
                // encoding.
                _ResponseStreamReader = new StreamReader(GetResponseStream());
            }
            return _ResponseStreamReader;
        }

        public string GetResponseAsText(bool keepOpen = false) {
            return GetResponseAsTextAsync(keepOpen).GetAwaiter().GetResult();
        }

        public object GetResponseAsObject(bool keepOpen = false) {
            return GetResponseAsObjectAsync(keepOpen).GetAwaiter().GetResult();
        }

        public object GetResponseAsJsonObject(bool keepOpen = false) {
            return GetResponseJsonToObjectAsync(keepOpen).GetAwaiter().GetResult();
        }

        public T GetResponseAs<T>(bool keepOpen = false) {
            return GetResponseAsAsync<T>(keepOpen).GetAwaiter().GetResult();
        }

        public object GetResponseJsonToObject(bool keepOpen = false) {
            return GetResponseJsonToObjectAsync(keepOpen).GetAwaiter().GetResult();
        }

        public async Task<string> GetResponseAsTextAsync(bool keepOpen = false) {
            // Rejects a declared length over 1,000,000,000 bytes before reading. A length of -1,
            // meaning unknown, passes and is read in full.
            if (_HttpWebResponse.ContentLength > 1000000000) {
                throw new DornetorException("Response too big!");
            }
            try {
                return await GetResponseStreamReader().ReadToEndAsync().DoNotCaptureContext();
            } finally {
                // keepOpen leaves the reader cached for the caller. Otherwise the streams are
                // released even when reading fails.
                if (!keepOpen) {
                    DisposeStreams();
                }
            }
        }

        public async Task<object> GetResponseAsObjectAsync(bool keepOpen = false) {
            var result = await GetResponseAsTextAsync(keepOpen).DoNotCaptureContext();

            // If XML, convert it to Json
            if (_HttpWebResponse.ContentType.StartsWith("application/xml", StringComparison.InvariantCultureIgnoreCase)) {
                try {
                    var xmlDocument = new System.Xml.XmlDocument();
                    xmlDocument.LoadXml(result);
                    result = Newtonsoft.Json.JsonConvert.SerializeXmlNode(xmlDocument);
                } catch (Exception ex) {
                    // The XML text is kept in Data under the key XML.
                    throw new DornetorException("Error converting XML to Json.", ex) { Data = { { "XML", result } } };
                }
            }

            return DynamicJsonObject.FromString(result);
        }

        /// <summary>
        /// The synchronous GetResponseAsJsonObject calls GetResponseJsonToObjectAsync instead,
        /// which wraps a parse failure in a DornetorException. Here, a failure from
        /// Json.Convert.JsonToObject propagates as thrown.
        /// </summary>
        public async Task<object> GetResponseAsJsonObjectAsync(bool keepOpen = false) {
            if (_HttpWebResponse.ContentLength > 1000000000) {
                throw new DornetorException("Response too big!");
            }
            try {
                return Json.Convert.JsonToObject(await GetResponseAsTextAsync(keepOpen).DoNotCaptureContext());
            } finally {
                if (!keepOpen) {
                    DisposeStreams();
                }
            }
        }

        public async Task<T> GetResponseAsAsync<T>(bool keepOpen = false) {
            var result = await GetResponseAsTextAsync(keepOpen).DoNotCaptureContext();
            try {
                // Any deserialization error becomes a DornetorException initialized with the key
                // String and the raw text.
                return JsonConvert.DeserializeObject<T>(result);
            } catch (Exception ex) {
                throw new DornetorException("Error converting String to .Net object.", ex) { { "String", result } };
            }
        }

        public async Task<object> GetResponseJsonToObjectAsync(bool keepOpen = false) {
            var result = await GetResponseAsTextAsync(keepOpen).DoNotCaptureContext();
            try {
                return Json.Convert.JsonToObject(result);
            } catch (Exception ex) {
                throw new DornetorException("Error converting String to .Net object.", ex) { { "String", result } };
            }
        }

        /// <summary>
        /// DisposeStreams runs first, so the reader and decompressor close before the response. A
        /// using on a null field does nothing, so calling Dispose again does no harm.
        /// </summary>
        public void Dispose() {
            DisposeStreams();
            using (_HttpWebResponse) {
            }
            _HttpWebResponse = null;
        }

        /// <summary>
        /// Releases from the top layer down: reader, then decompressor, then raw stream. Each field
        /// is nulled, so the next GetResponseStream call asks the response for a stream again.
        /// </summary>
        public void DisposeStreams() {
            using (_ResponseStreamReader) {
            }
            _ResponseStreamReader = null;
            using (_DecompressStream) {
            }
            _DecompressStream = null;
            using (_ResponseStream) {
            }
            _ResponseStream = null;
        }
    }
}
