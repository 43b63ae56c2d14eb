/*
 * Receives the access token field from the token endpoint's JSON response.
 */
namespace WelsaNor
{
    public class GreatsoftToken
    {
        public string access_token { get; set; }
    }

}
