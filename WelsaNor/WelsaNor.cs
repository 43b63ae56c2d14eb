/*
 * Fetches client rows from the service's client lookup endpoint, filtered, paged and optionally
 * renamed, and can reduce them to one row per group. LookupClients turns the caller's filters into
 * one OData filter and passes it to Execute. Execute gets a bearer token from RequestToken, then
 * requests pages with a growing $skip until an empty page arrives. LookupGroups narrows the column
 * mappings to group columns, runs LookupClients and keeps one row per group code. Each mapping
 * runs from output name (key) to source column (value).
 */
using WelsaNor.OData;
using Newtonsoft.Json;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace WelsaNor
{
    public class WelsaNor
    {
        private readonly IRestClientFactory _restFactory;
        private readonly GreatsoftConfig _config;

        public WelsaNor(IRestClientFactory restFactory, GreatsoftConfig config)
        {
            _restFactory = restFactory;
            _config = config;
        }
        /// <summary>
        /// Returns one row per distinct group code: the first row in which each code appears wins,
        /// and rows lacking the code column are dropped.
        /// </summary>
        public List<Dictionary<string, string>> LookupGroups(IDictionary<string, string> filters, IDictionary<string, string> columnMappings)
        {
            // Null or empty mappings fall back to the two default group columns. Supplied mappings
            // are cut to keys starting with "Group", so {"GroupCode":"GCode","Name":"CName"} keeps
            // only GroupCode. If no key qualifies, the mapping is empty and Execute returns
            // unrenamed rows.
            if (columnMappings?.Any() == true)
            {
                columnMappings = columnMappings.Where(kvp => kvp.Key.StartsWith("Group")).ToDictionary(p => p.Key, p => p.Value);
            }
            else
            {
                columnMappings = new Dictionary<string, string>
                {
                    { "GroupCode", "GroupCode" },
                    { "GroupDescription", "GroupDescription" }
                };
            }
            var queryResult = LookupClients(filters, columnMappings);
            Dictionary<string, Dictionary<string, string>> groupedResult = new Dictionary<string, Dictionary<string, string>>();

            // Execute has renamed the rows to the mapping keys, so the group code is read under
            // GroupCode whatever source column it came from.
            string clientCodeKey = "GroupCode";
            foreach (Dictionary<string, string> row in queryResult)
            {
                if (row.ContainsKey(clientCodeKey))
                {
                    var code = row[clientCodeKey];
                    if (!groupedResult.ContainsKey(code))
                    {
                        groupedResult[code] = row;
                    }
                }
            }

            return groupedResult.Select(x => x.Value).ToList();
        }
        public List<Dictionary<string, string>> LookupClients(IDictionary<string, string> filters, IDictionary<string, string> columnMappings)
        {
            var odataFilters = GetODataFilters(filters);
            return Execute("/Rest/Api/CRMLookup/ClientGenInfo", odataFilters, columnMappings);
        }

        private IList<ODataFilter> GetODataFilters(IDictionary<string, string> filters)
        {
            // Null or empty filters send no $filter. Otherwise all pairs are ANDed as equality
            // tests in one filter, e.g. {"ClientCode":"A'B","Status":"X"} becomes ClientCode eq
            // 'A''B' and Status eq 'X'.
            if (filters?.Any() != true) return new List<ODataFilter>();
            var constraints = filters
                .Select(kvp => new ODataConstraint(kvp.Key, kvp.Value, ConstraintType.Equals))
                .ToList();
            return new List<ODataFilter>
            {
                new ODataFilter(constraints)
            };
        }

        private string GetToken()
        {
            return RequestToken().access_token;
        }

        /// <summary>
        /// Uses the client-credentials grant with the PM.Read scope. Any unsuccessful response
        /// throws, carrying the transport error.
        /// </summary>
        private GreatsoftToken RequestToken()
        {
            var client = new RestClient(_config.BaseUri);
            var request = new RestRequest("/Rest/Api/Token");
            request.AddParameter("client_id", _config.ClientId);
            request.AddParameter("client_secret", _config.ClientSecret);
            request.AddParameter("grant_type", "client_credentials");
            request.AddParameter("scope", "PM.Read");

            var resp = client.Post(request);
            if (resp.IsSuccessful == true)
            {
                return JsonConvert.DeserializeObject<GreatsoftToken>(resp.Content);
            }
            throw new Exception("Could not successfully authenticate with Greatsoft: " + resp.ErrorMessage, resp.ErrorException);
        }

        /// <summary>
        /// The token is fetched once per call and reused for every page.
        /// </summary>
        private List<Dictionary<string, string>> Execute(string endpoint, IList<ODataFilter> odataFilters, IDictionary<string, string> columnMappings)
        {
            var totalResult = new LinkedList<Dictionary<string, string>>();
            var skip = 0;
            var token = GetToken();
            var client = _restFactory.GetRestClient(_config.BaseUri);
            List<Dictionary<string, string>> clientsList;

            do
            {
                var request = new RestRequest(endpoint);
                request.AddHeader("Authorization", "Bearer " + token);
                request.AddHeader("Accept", "application/json");
                request.AddHeader("x-api-version", "V1");
                // $skip grows by the number of rows received, so pages of 100, 100 and 0 rows are
                // requested with skip 0, 100 and 200. The loop ends after the empty page.
                request.AddParameter("$skip", skip);
                foreach (var oDataFilter in odataFilters)
                {
                    request.AddParameter("$filter", oDataFilter);
                }
                if (columnMappings?.Any() == true)
                {
                    // Only the mapped source columns are requested, e.g. ClientCode,ClientName.
                    string columnNames = String.Join(",", columnMappings.Values);
                    request.AddParameter("$select", columnNames);
                }

                var resp = client.Get(request);
                if (resp.IsSuccessful == true)
                {
                    clientsList = JsonConvert.DeserializeObject<List<Dictionary<string, string>>>(resp.Content);
                    foreach (var clientDictionary in clientsList)
                    {
                        totalResult.AddLast(clientDictionary);
                    }
                    skip += clientsList.Count;
                }
                else
                {
                    // A failed page throws, discarding rows already gathered.
                    if (resp.StatusCode == HttpStatusCode.BadRequest)
                    {
                        // This may often be an issue with the column mappings, so we report it in a 
                        // different way.
                        throw new Exception("Issue with GreatSoft query - please contact support. This may be an issue with the column mappings used.");
                    }

                    throw new Exception("Could not communicate with Greatsoft: " + resp.ErrorMessage, resp.ErrorException);
                }
            } while (clientsList.Count > 0);

            // Each row is rebuilt with mapping keys as column names, so {"Code":"ClientCode"}
            // turns ClientCode=C1 into Code=C1. A source column missing from a row is left out of
            // that row rather than set empty.
            if (columnMappings?.Any() == true)
            {
                // rename the columns

                return totalResult.Select(resultDictionary =>
                {
                    var outputDictionary = new Dictionary<string, string>();

                    foreach (var mapping in columnMappings)
                    {
                        if (resultDictionary.ContainsKey(mapping.Value))
                        {
                            outputDictionary.Add(mapping.Key, resultDictionary[mapping.Value]);
                        }
                    }
                    return outputDictionary;
                }).ToList();
            }

            // Without mappings, rows keep the service's own column names.
            return totalResult.ToList();
        }
    }
}
