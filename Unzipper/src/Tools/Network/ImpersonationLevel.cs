namespace Tools.Network
{
    // An enumeration of supported impersonation levels.
    // The levels  are taken from the Win32 SECURITY_IMPERSONATION_LEVEL enumeration,
    // as documented here: https://msdn.microsoft.com/en-us/library/windows/desktop/aa379572.aspx
    public enum ImpersonationLevel
    {
        /// <summary>
        /// Values must match the Win32 constants because they are passed through unchanged.
        /// </summary>
        SecurityAnonymous = 0,
        SecurityIdentification = 1,
        SecurityImpersonation = 2,
        SecurityDelegation = 3
    }
}
