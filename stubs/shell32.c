/* Stand-in for Windows' shell32.dll, which is not on this machine: only ShellExecuteEx, as
   checkpath calls it with the verb "properties". It opens no dialog: for an existing file or
   folder it reports the verb and the path on standard error; else it fails with the last error
   2, file not found, as the kernel32 stand-in keeps it. */
#include <stdio.h>
#include <unistd.h>

/* SHELLEXECUTEINFO as checkpath marshals it, with Ansi strings. */
typedef struct {
	int cbSize;
	int fMask;
	void *hwnd;
	const char *lpVerb;
	const char *lpFile;
	const char *lpParameters;
	const char *lpDirectory;
	int nShow;
	void *hInstApp;
	void *lpIDList;
	const char *lpClass;
	void *hkeyClass;
	int dwHotKey;
	void *hIcon;
	void *hProcess;
} SHELLEXECUTEINFO;

void SetLastError(int code);

int ShellExecuteEx(SHELLEXECUTEINFO *info)
{
	if (info->lpFile == NULL || access(info->lpFile, F_OK) != 0) {
		SetLastError(2);
		return 0;
	}
	fprintf(stderr, "shell32: %s \"%s\"\n", info->lpVerb, info->lpFile);
	return 1;
}
