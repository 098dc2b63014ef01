/*
 * Extensions on KeyValuePair: one renders the value as quote-escaped text, the other lets a pair
 * be deconstructed into key and value.
 */
using System;
using System.Collections.Generic;

public static class KeyValuePairExtension
{
    public static string GetValue<TKey, TValue>(this KeyValuePair<TKey, TValue> source)
    {
        // A null value short-circuits the whole chain to an empty string. Each single quote is
        // doubled, so "O'Neil" becomes "O''Neil".
        return source.Value?.ToString().Replace("'", "''") ?? "";
    }

    /// <summary>
    /// Lets callers write "var (k, v) = pair" or deconstruct pairs in foreach loops.
    /// </summary>
    public static void Deconstruct<TKey, TValue>(this KeyValuePair<TKey, TValue> source, out TKey Key, out TValue Value)
    {
        Key = source.Key;
        Value = source.Value;
    }
}
