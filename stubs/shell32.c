/*
 * Stand-in for Windows' shell32.dll, for PC Sweeper under Mono. Built as libshell32.so, which
 * Mono loads for DllImport("shell32.dll"). The Recycle Bin is the desktop's own trash folder,
 * $XDG_DATA_HOME/Trash (by default ~/.local/share/Trash) with files/ and info/.
 */
#define _XOPEN_SOURCE 500
#include <dirent.h>
#include <ftw.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define S_OK 0
#define E_INVALIDARG ((int32_t)0x80070057)
#define E_UNEXPECTED ((int32_t)0x8000FFFF)
#define E_FAIL ((int32_t)0x80004005)

static __thread int64_t total_size;
static __thread int failures;

static void trash_path(char *out, size_t n, const char *sub)
{
    const char *data = getenv("XDG_DATA_HOME");
    if (data && *data) snprintf(out, n, "%s/Trash/%s", data, sub);
    else snprintf(out, n, "%s/.local/share/Trash/%s", getenv("HOME"), sub);
}

static int64_t count_items(const char *dir)
{
    int64_t count = 0;
    DIR *d = opendir(dir);
    struct dirent *e;
    if (!d) return 0;
    while ((e = readdir(d)))
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) count++;
    closedir(d);
    return count;
}

static int add_size(const char *path, const struct stat *st, int type, struct FTW *ftw)
{
    (void)path; (void)ftw;
    if (type == FTW_F) total_size += st->st_size;
    return 0;
}

static int remove_item(const char *path, const struct stat *st, int type, struct FTW *ftw)
{
    (void)st; (void)type;
    if (ftw->level > 0 && remove(path) != 0) failures++;
    return 0;
}

/* SHQUERYRBINFO: cbSize, then i64Size and i64NumItems, packed (20 bytes) or aligned (24). */
int32_t SHQueryRecycleBin(const char *root, void *info)
{
    (void)root;
    uint32_t cb;
    char files[4096];
    memcpy(&cb, info, sizeof cb);
    if (cb != 20 && cb != 24) return E_INVALIDARG;
    trash_path(files, sizeof files, "files");
    int64_t count = count_items(files);
    total_size = 0;
    if (count > 0) nftw(files, add_size, 16, FTW_PHYS);
    size_t offset = cb == 20 ? 4 : 8;
    memcpy((char *)info + offset, &total_size, 8);
    memcpy((char *)info + offset + 8, &count, 8);
    return S_OK;
}

/* Deletes everything in the trash; an empty one answers E_UNEXPECTED, as Windows does. */
int32_t SHEmptyRecycleBin(void *hwnd, const char *root, uint32_t flags)
{
    (void)hwnd; (void)root; (void)flags;
    char files[4096], info[4096];
    trash_path(files, sizeof files, "files");
    trash_path(info, sizeof info, "info");
    if (count_items(files) == 0 && count_items(info) == 0) return E_UNEXPECTED;
    failures = 0;
    nftw(files, remove_item, 16, FTW_DEPTH | FTW_PHYS);
    nftw(info, remove_item, 16, FTW_DEPTH | FTW_PHYS);
    return failures ? E_FAIL : S_OK;
}

/* QUNS_ACCEPTS_NOTIFICATIONS: nothing runs full screen here. */
int32_t SHQueryUserNotificationState(int32_t *state)
{
    *state = 5;
    return S_OK;
}
