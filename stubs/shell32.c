/* Stand-in for the Windows DLL shell32, for Mono on Linux: only the functions that
   src/File.vb and src/Common.vb call. A backslash in a path is taken as '/', as MONO_IOMAP does. */
#define _XOPEN_SOURCE 700
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <ftw.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

/* SHFILEOPSTRUCT exactly as File.vb declares it. */
typedef struct {
    void *hWnd;
    int wFunc;
    const char *pFrom;
    const char *pTo;
    int fFlags;
    int fAnyOperationAborted;
    void *hNameMappings;
    const char *lpszProgressTitle;
} SHFILEOPSTRUCTA;

enum { FO_MOVE = 1, FO_COPY = 2, FO_DELETE = 3, FO_RENAME = 4 };

static void unix_path(char *Out, const char *In)
{
    snprintf(Out, 4096, "%s", In ? In : "");
    for (; *Out; Out++)
        if (*Out == '\\') *Out = '/';
}

static int remove_entry(const char *Path, const struct stat *St, int Flag, struct FTW *Ftw)
{
    return remove(Path);
}

static int remove_tree(const char *Path)
{
    return nftw(Path, remove_entry, 16, FTW_DEPTH | FTW_PHYS);
}

static int copy_file(const char *Src, const char *Dst, mode_t Mode)
{
    char Buf[65536];
    ssize_t N = 0;
    int In = open(Src, O_RDONLY), Out;
    if (In < 0) return -1;
    Out = open(Dst, O_WRONLY | O_CREAT | O_TRUNC, Mode);
    if (Out < 0) { close(In); return -1; }
    while ((N = read(In, Buf, sizeof Buf)) > 0)
        if (write(Out, Buf, N) != N) { N = -1; break; }
    close(In);
    close(Out);
    return N < 0 ? -1 : 0;
}

/* A file, or a folder with all that it holds. */
static int copy_tree(const char *Src, const char *Dst)
{
    struct stat St;
    struct dirent *E;
    char S[4096], D[4096];
    int Rc = 0;
    DIR *Dir;
    if (stat(Src, &St) != 0) return -1;
    if (!S_ISDIR(St.st_mode)) return copy_file(Src, Dst, St.st_mode & 07777);
    if (mkdir(Dst, St.st_mode & 07777) != 0 && errno != EEXIST) return -1;
    if ((Dir = opendir(Src)) == NULL) return -1;
    while ((E = readdir(Dir)) != NULL) {
        if (strcmp(E->d_name, ".") == 0 || strcmp(E->d_name, "..") == 0) continue;
        snprintf(S, sizeof S, "%s/%s", Src, E->d_name);
        snprintf(D, sizeof D, "%s/%s", Dst, E->d_name);
        Rc |= copy_tree(S, D);
    }
    closedir(Dir);
    return Rc;
}

/* Copy, move, delete or rename each path of the double-null list pFrom. Copy and move into an
   existing folder keep the name. 0 on success, non-zero on failure, as Win32 does. What the flags
   ask of Windows' dialogs and Recycle Bin has nothing to act on here: the delete deletes. */
int SHFileOperationA(SHFILEOPSTRUCTA *Op)
{
    char Src[4096], Dst[4096];
    const char *From, *Name;
    struct stat St;
    int Rc = 0;
    for (From = Op->pFrom; From && *From; From += strlen(From) + 1) {
        unix_path(Src, From);
        if (Op->wFunc == FO_DELETE) {
            Rc |= remove_tree(Src);
            continue;
        }
        unix_path(Dst, Op->pTo);
        if (Op->wFunc != FO_RENAME && stat(Dst, &St) == 0 && S_ISDIR(St.st_mode)) {
            Name = strrchr(Src, '/') ? strrchr(Src, '/') + 1 : Src;
            snprintf(Dst + strlen(Dst), sizeof Dst - strlen(Dst), "/%s", Name);
        }
        if (Op->wFunc == FO_COPY)
            Rc |= copy_tree(Src, Dst);
        else if (rename(Src, Dst) != 0)
            Rc |= (Op->wFunc == FO_MOVE && errno == EXDEV && copy_tree(Src, Dst) == 0) ? remove_tree(Src) : -1;
    }
    Op->fAnyOperationAborted = 0;
    return Rc != 0;
}

/* HOME followed by Rest. */
static void home_dir(char *Out, const char *Rest)
{
    snprintf(Out, 4096, "%s%s", getenv("HOME") ? getenv("HOME") : "", Rest);
}

/* An XDG folder: its environment variable, else HOME followed by Rest. */
static void xdg_dir(char *Out, const char *Key, const char *Rest)
{
    const char *Env = getenv(Key);
    if (Env && *Env) snprintf(Out, 4096, "%s", Env);
    else home_dir(Out, Rest);
}

/* The folder of a CSIDL, answered the way Mono answers Environment.GetFolderPath for the same
   number; the "item ID list" is the path itself. E_FAIL for a CSIDL with no folder here. */
int SHGetSpecialFolderLocation(int hWndOwner, int nFolder, char **ppidl)
{
    char Path[4096];
    *ppidl = NULL;
    switch (nFolder) {
    case 0x00: case 0x10: xdg_dir(Path, "XDG_DESKTOP_DIR", "/Desktop"); break;
    case 0x05: case 0x28: home_dir(Path, ""); break;
    case 0x0D: xdg_dir(Path, "XDG_MUSIC_DIR", "/Music"); break;
    case 0x14: home_dir(Path, "/.fonts"); break;
    case 0x15: xdg_dir(Path, "XDG_TEMPLATES_DIR", "/Templates"); break;
    case 0x1A: xdg_dir(Path, "XDG_CONFIG_HOME", "/.config"); break;
    case 0x1C: xdg_dir(Path, "XDG_DATA_HOME", "/.local/share"); break;
    case 0x23: strcpy(Path, "/usr/share"); break;
    case 0x27: xdg_dir(Path, "XDG_PICTURES_DIR", "/Pictures"); break;
    case 0x2D: strcpy(Path, "/usr/share/templates"); break;
    default: return (int)0x80004005;
    }
    *ppidl = strdup(Path);
    return 0;
}

/* Copies the path held by the item ID list into pszPath (MAX_PATH). */
int SHGetPathFromIDList(const char *pidl, char *pszPath)
{
    if (pidl == NULL || strlen(pidl) >= 260) return 0;
    strcpy(pszPath, pidl);
    return 1;
}

/* Opens lpFile as the desktop would: an executable file runs with lpParameters, in lpDirectory
   when one is given; any other file opens in a viewer window (xmessage -file). Above 32 on
   success, as Win32 does. */
void *ShellExecuteA(void *hWnd, const char *lpOperation, const char *lpFile,
                    const char *lpParameters, const char *lpDirectory, int nShowCmd)
{
    char File[4096], Dir[4096];
    struct stat St;
    pid_t Pid;
    unix_path(File, lpFile);
    unix_path(Dir, lpDirectory);
    if (stat(File, &St) != 0) return (void *)2;
    Pid = fork();
    if (Pid < 0) return (void *)0;
    if (Pid == 0) {
        /* The viewer outlives this child, so nothing is left to reap. */
        if (fork() == 0) {
            if (*Dir && chdir(Dir) != 0) _exit(127);
            if (S_ISREG(St.st_mode) && access(File, X_OK) == 0)
                execl("/bin/sh", "sh", "-c", "exec \"$0\" $1", File, lpParameters ? lpParameters : "", (char *)NULL);
            else
                execlp("xmessage", "xmessage", "-file", File, (char *)NULL);
            _exit(127);
        }
        _exit(0);
    }
    waitpid(Pid, NULL, 0);
    return (void *)42;
}
