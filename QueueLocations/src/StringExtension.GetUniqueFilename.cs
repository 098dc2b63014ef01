using System.IO;

/// <summary>The part of the global StringExtension that Digitiser's commands call.</summary>
public static partial class StringExtension
{
	/// <summary>
	/// The path folder + name + "." + extension, or, when that file exists, the first of
	/// name-1, name-2, ... that does not.
	/// </summary>
	public static string GetUniqueFilename(string folder, string name, string extension)
	{
		string path = folder + name + "." + extension;
		for (int i = 1; File.Exists(path); i++)
			path = folder + name + "-" + i + "." + extension;
		return path;
	}
}
