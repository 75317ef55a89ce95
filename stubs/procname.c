/*
 * Stand-in for the process list of Windows, for PC Sweeper Setup under Mono. Windows names a
 * running program after its file (PCSweeper.exe); here every managed program runs as mono, and
 * Mono's Process.GetProcessesByName reads a process's name from its /proc/<pid>/exe link. Preloaded
 * into Setup (LD_PRELOAD=libprocname.so), this makes the link of another process that runs mono
 * read as the first .exe on its command line.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <fcntl.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>

ssize_t readlink(const char *path, char *buf, size_t size)
{
    static ssize_t (*real_readlink)(const char *, char *, size_t);
    if (!real_readlink) real_readlink = (ssize_t (*)(const char *, char *, size_t))dlsym(RTLD_NEXT, "readlink");
    ssize_t n = real_readlink(path, buf, size);
    int pid;
    char rest[8], file[64], cmdline[4096];
    if (n <= 0 || sscanf(path, "/proc/%d/%7s", &pid, rest) != 2 || strcmp(rest, "exe") || pid == getpid()) return n;
    const char *name = memrchr(buf, '/', (size_t)n);
    name = name ? name + 1 : buf;
    if (strncmp(name, "mono", 4) != 0) return n;
    snprintf(file, sizeof file, "/proc/%d/cmdline", pid);
    int fd = open(file, O_RDONLY);
    if (fd < 0) return n;
    ssize_t len = read(fd, cmdline, sizeof cmdline - 1);
    close(fd);
    if (len <= 0) return n;
    cmdline[len] = 0;
    /* Arguments are separated by NULs; the first is mono itself. */
    for (char *arg = cmdline + strlen(cmdline) + 1; arg < cmdline + len; arg += strlen(arg) + 1) {
        size_t alen = strlen(arg);
        if (alen > 4 && strcmp(arg + alen - 4, ".exe") == 0 && alen < size) {
            memcpy(buf, arg, alen + 1);
            return (ssize_t)alen;
        }
    }
    return n;
}
