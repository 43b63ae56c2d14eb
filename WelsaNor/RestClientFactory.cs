/*
 * Creates a RestSharp client for the base address and assigns it a new WebProxy with no address
 * set.
 */
using RestSharp;

namespace WelsaNor
{
    public class RestClientFactory : IRestClientFactory
    {
        public IRestClient GetRestClient(string baseUrl)
        {
            var client = new RestClient(baseUrl);
            client.Proxy = new System.Net.WebProxy();
            return client;
        }
    }
}
