using Newtonsoft.Json;

public static class StringExtension
{
    public static string AsPostgresString(this string value)
    {
        // Lowercases the whole text, then doubles single quotes so it can sit inside a SQL string
        // literal.
        return $"'{value.ToLower().Replace("'", "''")}'";
    }

    public static string AsJson(this string value)
    {
        var splitValue = value.Split(new[] { ':' }, 2);
        // Split at the first colon only, so "time:10:30" yields {"time":"10:30"}; with no colon the
        // value is empty. JsonConvert.ToString quotes and escapes each part.
        return "{" + JsonConvert.ToString(splitValue[0].ToLower()) + ":" + JsonConvert.ToString(splitValue.Length > 1 ? splitValue[1] : "") + "}";
    }
}
