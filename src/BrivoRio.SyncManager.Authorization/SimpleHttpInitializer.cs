/*
 * Puts the access token given at construction on each request of a Google API client. Initialize
 * registers the object as an execute interceptor, and InterceptAsync then sets a Bearer
 * Authorization header before each send, replacing any header already set.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;

using Google.Apis.Http;

namespace BrivoRio.SyncManager.Authorization
{
    /// <summary>
    /// Puts the access token on every request of a client as a bearer Authorization header.
    /// </summary>
    public class SimpleHttpInitializer : IConfigurableHttpClientInitializer, IHttpExecuteInterceptor
    {
        private readonly string accessToken;

        public SimpleHttpInitializer(string accessToken)
        {
            this.accessToken = accessToken;
        }

        public void Initialize(ConfigurableHttpClient httpClient)
        {
            httpClient.MessageHandler.AddExecuteInterceptor(this);
        }

        public Task InterceptAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", accessToken);
            return Task.FromResult(0);
        }
    }
}
