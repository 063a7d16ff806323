/* Stand-in for Windows' kernel32.dll, which is not on this machine: only the calling thread's
   last error, which the shell32 stand-in sets. It goes to errno too, where Mono looks for it after
   a call declared with SetLastError, and where checkpath reads it with Marshal.GetLastWin32Error. */
#include <errno.h>

static __thread int last_error;

void SetLastError(int code)
{
	last_error = code;
	errno = code;
}

int GetLastError(void)
{
	return last_error;
}
