/* Stand-in for Windows' kernel32.dll, which is not on this machine: only SetLastError, which the
   shell32 stand-in calls. The calling thread's last error is its errno, where Mono looks after a
   call declared with SetLastError, and where checkpath reads it with Marshal.GetLastWin32Error. */
#include <errno.h>

void SetLastError(int code)
{
	errno = code;
}
