/*
 * Exposes a static AppSettings object that only this assembly can assign.
 */
namespace WelsaNor.Configuration
{
    public class ConfigurationManager
    {
        public static object AppSettings { get; internal set; }
    }
}
