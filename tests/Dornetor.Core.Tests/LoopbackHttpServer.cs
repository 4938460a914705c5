using System;
using System.Collections.Concurrent;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;

namespace Dornetor.Core.Tests
{
    /// <summary>
    /// A real HTTP server for the web request tests: Kestrel on a free port of 127.0.0.1, which also
    /// answers when called as localhost (a second host name for the same server). Each request is read
    /// whole, kept in Received, and answered by the test's handler. (HttpListener refuses a request
    /// with a Transfer-Encoding other than chunked, which one test sends.)
    /// </summary>
    sealed class LoopbackHttpServer : IDisposable
    {
        public sealed record Request(string Method, string Path, string Host, NameValueCollection Headers, byte[] Body)
        {
            public string Text => Encoding.UTF8.GetString(Body);
        }

        readonly WebApplication _app;
        public readonly int Port;
        public readonly ConcurrentQueue<Request> Received = new ConcurrentQueue<Request>();

        public LoopbackHttpServer(Action<Request, HttpResponse> handler)
        {
            var builder = WebApplication.CreateSlimBuilder();
            builder.Logging.ClearProviders();
            builder.Services.Configure<HostOptions>(o => o.ShutdownTimeout = TimeSpan.FromSeconds(1));
            builder.WebHost.UseUrls("http://127.0.0.1:0").ConfigureKestrel(o => o.AllowSynchronousIO = true);
            _app = builder.Build();
            _app.Run(async context =>
            {
                var body = new MemoryStream();
                await context.Request.Body.CopyToAsync(body);
                var headers = new NameValueCollection();
                foreach (var header in context.Request.Headers)
                {
                    headers.Add(header.Key, header.Value.ToString());
                }
                var request = new Request(context.Request.Method, context.Request.Path + context.Request.QueryString,
                    context.Request.Host.Host, headers, body.ToArray());
                Received.Enqueue(request);
                handler(request, context.Response);
            });
            _app.StartAsync().GetAwaiter().GetResult();
            Port = new Uri(_app.Urls.First()).Port;
        }

        public string Url(string path = "/", string host = "127.0.0.1") => $"http://{host}:{Port}{path}";

        public static void Reply(HttpResponse response, string text, string contentType = "application/json")
        {
            Reply(response, Encoding.UTF8.GetBytes(text), contentType);
        }

        public static void Reply(HttpResponse response, byte[] body, string contentType)
        {
            response.ContentType = contentType;
            response.ContentLength = body.Length;
            response.Body.Write(body, 0, body.Length);
        }

        public void Dispose()
        {
            _app.StopAsync().GetAwaiter().GetResult();
            ((IDisposable)_app).Dispose();
        }
    }
}
