/*
 * Extensions on KeyValuePair: one renders the value as quote-escaped text, and one enables
 * tuple-style deconstruction.
 */
using System.Collections.Generic;
public static class KeyValuePairExtension
{
	public static string GetValue<TKey, TValue>(this KeyValuePair<TKey, TValue> source)
	{
		// A null value becomes empty, and it's becomes it''s.
		return source.Value != null ? source.Value.ToString().Replace("'", "''") : "";
	}	
	
	public static void Deconstruct<TKey, TValue>(
		this KeyValuePair<TKey, TValue> source,
		out TKey Key,
		out TValue Value)
	{
		Key = source.Key;
		Value = source.Value;
	}
}
