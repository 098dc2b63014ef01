namespace Tools.Network
{
    // An enumeration of supported logon providers.
    // The providers are taken from the Win32 LOGON32_PROVIDER enumeration,
    // as documented here: https://msdn.microsoft.com/en-us/library/windows/desktop/aa378317.aspx
    public enum LogonProvider
    {
        /// <summary>
        /// The numeric values must match the Win32 constants passed to the logon call.
        /// </summary>
        LOGON32_PROVIDER_DEFAULT = 0,
        LOGON32_PROVIDER_WINNT35 = 1,
        LOGON32_PROVIDER_WINNT40 = 2,
        LOGON32_PROVIDER_WINNT50 = 3
    }
}
