/* Stand-in for Windows' kernel32.dll, which is not on this machine: only the calling thread's
   last error, which the shell32 stand-in sets and checkpath reads with GetLastError. */
static __thread int last_error;

void SetLastError(int code)
{
	last_error = code;
}

int GetLastError(void)
{
	return last_error;
}
