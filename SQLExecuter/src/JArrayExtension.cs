/*
 * Helpers for JSON arrays: one flattens the properties of every object in an array into a single
 * name-to-text map, the other selects an object by path.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;


public static class JArrayExtension
{
    public static Dictionary<string, string> ToDictionary(this JArray array)
    {
        Dictionary<string, string> returns = new Dictionary<string, string>();
        foreach (JObject obj in array.Children<JObject>())
        {
            foreach (JProperty prop in obj.Properties())
            {
                // Add throws when two objects in the array share a property name.
                returns.Add(prop.Name, prop.Value.ToString());
            }
        }

        return returns;
    }

    public static JObject GetObject(this JArray array, string path)
    {
        if (array == null)return null;
        return array.SelectToken(path) as JObject;
    }

}
