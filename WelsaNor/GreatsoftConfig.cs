/*
 * Holds the service's base address and client credentials, plus a token cache duration that
 * defaults to fifteen minutes.
 */
using System;

namespace WelsaNor
{
    public class GreatsoftConfig
    {
        public string BaseUri { get; set; }
        public string ClientId { get; set; }
        public string ClientSecret { get; set; }
        public TimeSpan TokenCacheTime { get; set; } = TimeSpan.FromMinutes(15);
    }
}
