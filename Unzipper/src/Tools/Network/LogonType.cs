namespace Tools.Network
{
    // An enumeration of supported logon types.
    // The types  are taken from the Win32 LOGON32_LOGON enumeration,
    // as documented here: https://msdn.microsoft.com/en-us/library/windows/desktop/aa378184.aspx
    public enum LogonType
    {
        /// <summary>
        /// Values are Win32 constants with gaps, so 6 is not defined here. Do not renumber them.
        /// </summary>
        LOGON32_LOGON_INTERACTIVE = 2,
        LOGON32_LOGON_NETWORK = 3,
        LOGON32_LOGON_BATCH = 4,
        LOGON32_LOGON_SERVICE = 5,
        LOGON32_LOGON_UNLOCK = 7,
        LOGON32_LOGON_NETWORK_CLEARTEXT = 8,
        LOGON32_LOGON_NEW_CREDENTIALS = 9
    }
}
