// Stand-in for WebDav.Client: the PUT and DELETE that 002_HLS's HLSWebDavOutput sends to a WebDAV
// server, over System.Net.Http.HttpClient.
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace WebDav
{
    public class WebDavClientParams
    {
        /// <summary>Names given to the client are resolved against this address.</summary>
        public Uri BaseAddress { get; set; }
        /// <summary>Requests go direct when null.</summary>
        public IWebProxy Proxy { get; set; }
        /// <summary>Requests go anonymously when null.</summary>
        public ICredentials Credentials { get; set; }
    }

    public class WebDavResponse
    {
        public WebDavResponse(int statusCode, string description)
        {
            StatusCode = statusCode;
            Description = description;
        }

        public int StatusCode { get; }
        public string Description { get; }
        public bool IsSuccessful => StatusCode >= 200 && StatusCode <= 299;
    }

    public class WebDavClient : IDisposable
    {
        private readonly HttpClient http;

        public WebDavClient(WebDavClientParams parameters)
        {
            var handler = new HttpClientHandler
            {
                Proxy = parameters.Proxy,
                UseProxy = parameters.Proxy != null,
                Credentials = parameters.Credentials,
                PreAuthenticate = parameters.Credentials != null,
            };
            http = new HttpClient(handler) { BaseAddress = parameters.BaseAddress };
        }

        /// <summary>Uploads the stream, from its current position, to the name.</summary>
        public async Task<WebDavResponse> PutFile(string requestUri, Stream stream)
        {
            using (var content = new StreamContent(stream))
            using (HttpResponseMessage response = await http.PutAsync(requestUri, content).ConfigureAwait(false))
                return new WebDavResponse((int)response.StatusCode, response.ReasonPhrase);
        }

        public async Task<WebDavResponse> Delete(string requestUri)
        {
            using (HttpResponseMessage response = await http.DeleteAsync(requestUri).ConfigureAwait(false))
                return new WebDavResponse((int)response.StatusCode, response.ReasonPhrase);
        }

        public void Dispose()
        {
            http.Dispose();
        }
    }
}
