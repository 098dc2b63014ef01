/* Stand-in for the Windows logon calls that Tools.Network.Impersonator P/Invokes (advapi32
 * LogonUser/DuplicateToken, kernel32 CloseHandle). Sign-in is not rebuilt: LogonUser accepts any
 * account and hands back the process's own user as the token (on Mono a token is a uid), so the
 * impersonation runs as the service's own user. Unzipper/Unzipper.csproj builds it with gcc
 * into liblogon.so beside Unzipper.dll, whose Unzipper.dll.config maps both DLL names to it. */
#include <unistd.h>
#include <stdint.h>

int LogonUser(const char *user, const char *domain, const char *password,
              int logonType, int logonProvider, intptr_t *token)
{
    *token = (intptr_t)geteuid();
    return 1;
}

int DuplicateToken(intptr_t token, int impersonationLevel, intptr_t *newToken)
{
    *newToken = token;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    return 1;
}
