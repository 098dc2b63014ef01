using Newtonsoft.Json;
using System;

public static partial class StringExtension
{
    public static string AsPostgresString(this string value)
    {
        // Doubling each single quote keeps the value inside one SQL literal, so "O'Neil" becomes
        // 'o''neil'. Lowering happens before quoting.
        return $"'{value.ToLower().Replace("'", "''")}'";
    }
    public static string AsJson(this string value)
    {
        string[] substrings = value.Split(new[] { ':' }, 2);
        // Split at the first colon only, so "time:10:30" yields {"time":"10:30"}; with no colon the
        // value is empty. JsonConvert.ToString quotes and escapes each part.
        return "{" + JsonConvert.ToString(substrings[0].ToLower()) + ":" + JsonConvert.ToString(substrings.Length > 1 ? substrings[1] : "") + "}";
    }
}
