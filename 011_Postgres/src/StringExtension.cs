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
        string[] substrings = value.Split(':');
        // Only the first two pieces are used, so "a:b:c" yields {"a":"b"}.
        return "{\"" + substrings[0].ToLower() + "\":\"" + substrings[1] + "\"}";
    }
}
