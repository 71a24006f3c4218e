/* Stand-in for the Windows advapi32.dll on Linux (stubs/native, built by native.targets into
 * libadvapi32.so). OpenProcessToken is a plain stand-in: there are no Windows access tokens
 * here, so it fails and gives no token (the caller logs the user as unknown). */
#include <errno.h>

int OpenProcessToken(void *ProcessHandle, int DesiredAccess, void **TokenHandle)
{
    (void)ProcessHandle; (void)DesiredAccess;
    if (TokenHandle) *TokenHandle = 0;
    errno = ENOSYS;
    return 0;
}
