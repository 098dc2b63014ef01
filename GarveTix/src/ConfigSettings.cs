using System;
using System.Configuration;

namespace GarveTix
{
	/// <summary>
	/// A static class to easily access to the application configuration settings
	/// </summary>
	public static class ConfigSettings
	{
		public static T GetSetting<T>(string key, T defaultValue = default(T)) where T : IConvertible
		{
			var value = ConfigurationManager.AppSettings[key] ?? "";
			T returnValue = defaultValue;
			if (!string.IsNullOrEmpty(value))
			{
				T temp = default(T);
				if (typeof(T) == typeof(string))
				{
					temp = (T)(object)string.Empty;
				}
				returnValue = (T)Convert.ChangeType(value, temp.GetTypeCode());
			}
			return returnValue;
		}
	}
}
