/*
 * JSON text helper: indented printing.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AlreLor.Utilities
{
    public static class JsonHelpers
    {
        public static string PrettyPrintJSON(string json)
        {
            // Any JSON value is accepted, whether object, array or scalar; text that does not
            // parse throws from Parse.
            return JToken.Parse(json).ToString(Formatting.Indented);
        }
    }
}
