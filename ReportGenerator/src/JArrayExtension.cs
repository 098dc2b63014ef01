/*
 * Extension helpers over Newtonsoft JArray: one merges every JSON object in an array into a single
 * name-to-text map, the other selects a JSON object by path and returns null for a null array or a
 * non-object match.
 */
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

public static class JArrayExtension
{
    public static Dictionary<string, string> ToDictionary(this JArray array)
    {
        var result = new Dictionary<string, string>();
        foreach (var token in array.Children<JObject>())
        {
            foreach (JProperty prop in token.Properties())
            {
                // Properties from all objects share one map, so a name repeated anywhere makes Add
                // throw ArgumentException.
                result.Add(prop.Name, prop.Value.ToString());
            }
        }
        return result;
    }

    public static JObject GetObject(this JArray array, string path)
    {
        if (array == null)
        {
            return null;
        }
        return array.SelectToken(path) as JObject;
    }
}
