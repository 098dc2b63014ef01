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
        var splitValue = value.Split(':');
        // With no colon this throws IndexOutOfRangeException, and text after a second colon is
        // dropped.
        return "{\"" + splitValue[0].ToLower() + "\":\"" + splitValue[1] + "\"}";
    }
}
