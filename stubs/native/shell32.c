/* Stands in for shell32.dll's SHQueryRecycleBinA, as Loginscript declares it: Int64 result,
   SHQUERYRBINFO by reference (cbSize Int32 at 0, i64Size at 8, i64NumItems at 16). This
   machine's recycle bin is the freedesktop Trash, $XDG_DATA_HOME/Trash/files (else
   $HOME/.local/share/Trash/files): i64NumItems counts the items in it, i64Size the bytes of
   their files, folders counted through. The root path is not used: there is one bin. */
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

typedef struct { int cbSize; long long i64Size, i64NumItems; } SHQUERYRBINFO;

#define E_INVALIDARG 0x80070057LL
#define E_FAIL 0x80004005LL

/* adds the bytes of the files under path to *size; 0, or -1 when a part can't be read */
static int walk(const char *path, long long *size)
{
    struct stat st;
    struct dirent *e;
    DIR *d;
    char sub[4096];
    int r = 0;
    if (lstat(path, &st)) return -1;
    if (!S_ISDIR(st.st_mode)) { *size += st.st_size; return 0; }
    if (!(d = opendir(path))) return -1;
    while ((e = readdir(d)))
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) {
            snprintf(sub, sizeof sub, "%s/%s", path, e->d_name);
            r |= walk(sub, size);
        }
    closedir(d);
    return r;
}

long long SHQueryRecycleBinA(const char *pszRootPath, SHQUERYRBINFO *info)
{
    const char *data = getenv("XDG_DATA_HOME"), *home = getenv("HOME");
    char trash[4096];
    struct dirent *e;
    DIR *d;
    if (!info || info->cbSize < 20) return E_INVALIDARG; /* 20: the packed size, 24: the aligned one */
    info->i64Size = info->i64NumItems = 0;
    if (data && *data == '/') snprintf(trash, sizeof trash, "%s/Trash/files", data);
    else if (home && *home) snprintf(trash, sizeof trash, "%s/.local/share/Trash/files", home);
    else return E_FAIL;
    if (!(d = opendir(trash))) return errno == ENOENT ? 0 : E_FAIL; /* no Trash yet: an empty bin */
    while ((e = readdir(d)))
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) info->i64NumItems++;
    closedir(d);
    return walk(trash, &info->i64Size) ? E_FAIL : 0;
}
