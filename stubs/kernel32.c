/* Stand-in for the Windows DLL kernel32, for Mono on Linux: only the functions that
   src/File.vb calls, answered from this machine's environment. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Copies Text into Buffer as Win32 does: the length written, or the size needed
   (with the null) when Buffer is too small. */
static int copy_out(const char *Text, char *Buffer, int Size)
{
    int Len = (int)strlen(Text);
    if (Len + 1 > Size) return Len + 1;
    memcpy(Buffer, Text, Len + 1);
    return Len;
}

/* The Windows folder: the environment variable windir; 0 (failure) where it is unset. */
int GetWindowsDirectoryA(char *Buffer, int Size)
{
    const char *Dir = getenv("windir");
    if (Dir == NULL) return 0;
    return copy_out(Dir, Buffer, Size);
}

/* system32 in the Windows folder, joined with the separator that windir uses. */
int GetSystemDirectoryA(char *Buffer, int Size)
{
    const char *Dir = getenv("windir");
    char Path[4096];
    if (Dir == NULL) return 0;
    snprintf(Path, sizeof Path, "%s%csystem32", Dir, strchr(Dir, '/') ? '/' : '\\');
    return copy_out(Path, Buffer, Size);
}

/* TMPDIR, else /tmp/, ending in a separator. */
int GetTempPathA(int Size, char *Buffer)
{
    const char *Dir = getenv("TMPDIR");
    char Path[4096];
    if (Dir == NULL || *Dir == '\0') Dir = "/tmp/";
    snprintf(Path, sizeof Path, "%s%s", Dir, Dir[strlen(Dir) - 1] == '/' ? "" : "/");
    return copy_out(Path, Buffer, Size);
}
