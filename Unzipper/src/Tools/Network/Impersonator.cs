using System;
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace Tools.Network
{
    /// <summary>
    /// P/Invoke declarations backing Impersonator. LogonUser and DuplicateToken return nonzero on
    /// success, so callers test against 0 and read the error with Marshal.GetLastWin32Error, which
    /// only works because SetLastError is true on those imports.
    /// </summary>
    class Win32NativeMethods
    {
        /// <summary>
        /// Declaration of the LogonUser methods from the advapi32.dll
        /// </summary>
        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern int LogonUser(
        string lpszUserName,
        string lpszDomain,
        string lpszPassword,
        int dwLogonType,
        int dwLogonProvider,
        ref IntPtr phToken);

        /// <summary>
        /// Declaration of the DuplicateToken method from the advapi32.dll
        /// </summary>
        /// <param name="impersonationLevel">System.Security.Principal.TokenImpersonationLevel
        /// DuplicateToken Data Type Value
        /// System.Security.Principal.TokenImpersonationLevel.Anonymous SecurityAnonymous = 0
        /// System.Security.Principal.TokenImpersonationLevel.Identification SecurityIdentification = 1
        /// System.Security.Principal.TokenImpersonationLevel.Impersonation SecurityImpersonation = 2
        /// System.Security.Principal.TokenImpersonationLevel.Delegation SecurityDelegation = 3
        /// </param>
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DuplicateToken(
        IntPtr hToken,
        int impersonationLevel,
        ref IntPtr hNewToken);

        /// <summary>
        /// Declaration of the RevertToSelf method from the advapi32.dll
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool RevertToSelf();

        /// <summary>
        /// Declaration of the CloseHandle method from the kernel32.dll
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        public extern static bool CloseHandle(IntPtr handle);
    }


    /// <summary>
    /// Class for handling impersonation and renew the original client identity
    /// </summary>
    public class Impersonator : IDisposable
    {
        /// <summary>
        /// Context returned by the first WindowsIdentity.Impersonate call in Impersonate; undoing
        /// it restores the identity the thread had before. Null whenever no impersonation is
        /// active.
        /// </summary>
        private WindowsImpersonationContext _wic;

        /// <summary>
        /// Starts the impersonation
        /// </summary>
        /// <param name="userName">The name of the user which should be used for impersonation</param>
        /// <param name="domainName">The domain of the corresponding user</param>
        /// <param name="password">The password for the authentification</param>
        /// <param name="logonType">
        /// Specifies the type of authentification.
        /// LogonType.LOGON32_LOGON_BATCH
        /// LogonType.LOGON32_LOGON_INTERACTIVE
        /// LogonType.LOGON32_LOGON_NETWORK
        /// LogonType.LOGON32_LOGON_NEW_CREDENTIALS
        /// LogonType.LOGON32_LOGON_SERVICE
        /// LogonType.LOGON32_LOGON_UNLOCK
        /// </param>
        /// <param name="logonProvider">
        /// Specifies the logon provider.
        /// LogonProvider.LOGON32_PROVIDER_DEFAULT
        /// LogonProvider.LOGON32_PROVIDER_WINNT40
        /// LogonProvider.LOGON32_PROVIDER_WINNT50
        /// </param>
        public Impersonator(string userName, string domainName, string password, LogonType logonType, LogonProvider logonProvider)
        {
            // Impersonation starts in the constructor, so a using block around a new instance runs
            // its body under the given account and reverts on Dispose.
            Impersonate(userName, domainName, password, logonType, logonProvider);
        }

        /// <summary>
        /// Starts the impersonation with default t
        /// logonType := LOGON32_LOGON_INTERACTIVE;
        /// LogonProvider := LOGON32_PROVIDER_DEFAULT;
        /// </summary>
        /// <param name="userName">The name of the user which should be used for impersonation</param>
        /// <param name="domainName">The domain of the corresponding user</param>
        /// <param name="password">The password for the authentification</param>
        public Impersonator(string userName, string domainName, string password)
        {
            Impersonate(userName, domainName, password, LogonType.LOGON32_LOGON_INTERACTIVE, LogonProvider.LOGON32_PROVIDER_DEFAULT);
        }

        /// <summary>
        /// Creates an instance without starting an impersonation
        /// </summary>
        public Impersonator()
        {
        }

        /// <summary>
        /// Stops the impersonation
        /// </summary>
        public void Dispose()
        {
            // Dispose only reverts the thread identity; the token handles were already closed when
            // impersonation started.
            UndoImpersonation();
        }

        /// <summary>
        /// Start the impersonation with default t
        /// logonType := LOGON32_LOGON_INTERACTIVE;
        /// LogonProvider := LOGON32_PROVIDER_DEFAULT;
        /// </summary>
        /// <param name="userName">The name of the user which should be used for impersonation</param>
        /// <param name="domainName">The domain of the corresponding user</param>
        /// <param name="password">The password for the authentification</param>
        public void Impersonate(string userName, string domainName, string password)
        {
            Impersonate(userName, domainName, password, LogonType.LOGON32_LOGON_INTERACTIVE, LogonProvider.LOGON32_PROVIDER_DEFAULT);
        }

        /// <summary>
        /// Start the impersonation
        /// </summary>
        /// <param name="userName">The name of the user which should be used for impersonation</param>
        /// <param name="domainName">The domain of the corresponding user</param>
        /// <param name="password">The password for the authentification</param>
        /// <param name="logonType">
        /// Specifies the type of authentification.
        /// LogonType.LOGON32_LOGON_BATCH
        /// LogonType.LOGON32_LOGON_INTERACTIVE
        /// LogonType.LOGON32_LOGON_NETWORK
        /// LogonType.LOGON32_LOGON_NEW_CREDENTIALS
        /// LogonType.LOGON32_LOGON_SERVICE
        /// LogonType.LOGON32_LOGON_UNLOCK
        /// </param>
        /// <param name="logonProvider">
        /// Specifies the logon provider.
        /// LogonProvider.LOGON32_PROVIDER_DEFAULT
        /// LogonProvider.LOGON32_PROVIDER_WINNT40
        /// LogonProvider.LOGON32_PROVIDER_WINNT50
        /// </param>
        public void Impersonate(string userName, string domainName, string password, LogonType logonType, LogonProvider logonProvider)
        {
            // Reverts any earlier impersonation first, so calling Impersonate twice on one
            // instance never stacks contexts that could not all be undone.
            UndoImpersonation();
            IntPtr logonTokenHandle = IntPtr.Zero;
            IntPtr duplicateTokenHandle = IntPtr.Zero;

            try
            {
                // Impersonating the zero token drops to the process identity, and the context
                // saved here is what UndoImpersonation later restores, so it must be captured
                // before the new identity is applied.
                _wic = WindowsIdentity.Impersonate(IntPtr.Zero);

                // Nonzero means the logon succeeded and logonTokenHandle holds a token that the
                // finally block must close.
                if (Win32NativeMethods.LogonUser(
                    userName,
                    domainName,
                    password,
                    (int)logonType,
                    (int)logonProvider,
                    ref logonTokenHandle) != 0)
                    if (Win32NativeMethods.DuplicateToken(logonTokenHandle, (int)ImpersonationLevel.SecurityImpersonation, ref duplicateTokenHandle) != 0)
                    {
                        // The identity holds its own copy of the token: disposed once the thread
                        // impersonates it.
                        using (WindowsIdentity wi = new WindowsIdentity(duplicateTokenHandle))
                        {
                            // The context this returns is discarded; undoing the earlier context
                            // in _wic is what ends impersonation.
                            wi.Impersonate();
                        }
                    }
                    else
                    {
                        throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
                    }
                else
                {
                    throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
                }
            }
            catch
            {
                // A failed logon restores the original identity here: a throwing constructor
                // leaves the caller no instance to dispose.
                UndoImpersonation();
                throw;
            }
            finally
            {
                // Both handles are closed even on success; the impersonating thread keeps its own
                // reference to the duplicated token, so the impersonation stays in effect.
                if (logonTokenHandle != IntPtr.Zero)
                    Win32NativeMethods.CloseHandle(logonTokenHandle);

                if (duplicateTokenHandle != IntPtr.Zero)
                    Win32NativeMethods.CloseHandle(duplicateTokenHandle);
            }
        }

        /// <summary>
        /// Ends the impersonation, resp. renews the original context of the user
        /// </summary>
        private void UndoImpersonation()
        {
            // Safe to call repeatedly: after the first call _wic is null and later calls do
            // nothing.
            if (_wic != null)
                _wic.Undo();
            _wic = null;
        }
    }
}
