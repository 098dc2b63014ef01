public static partial class StringExtension
{
	public static string AppendBackSlash(this string value)
	{
		// "C:\In" becomes "C:\In\", and "C:\In\" is returned unchanged.
		return value.EndsWith(@"\") ? value : value + @"\";
	}
}
