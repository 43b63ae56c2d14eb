/*
 * Supplies a REST client for a base address, so data requests can be given another client
 * implementation.
 */
using RestSharp;

namespace WelsaNor
{
    public interface IRestClientFactory
    {
        IRestClient GetRestClient(string baseUrl);
    }
}
