/* Stand-in for the kernel32 members that the two programs call: INI files, Sleep and short
   paths, on this machine's files (paths as ../../shared standins describe, see standin.c). */
#include "standin.h"
#include <stdio.h>
#include <string.h>
#include <errno.h>
#include <time.h>

EXPORT long GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                     char *buf, int size, const char *file)
{
    char value[8192];
    if (size <= 0) return 0;
    if (!ini_get(file, section, key, value, sizeof value)) {
        snprintf(value, sizeof value, "%s", def ? def : "");
        size_t n = strlen(value);
        while (n && value[n - 1] == ' ') value[--n] = 0;
    }
    size_t n = strlen(value);
    if (n > (size_t)size - 1) n = size - 1;
    memcpy(buf, value, n);
    buf[n] = 0;
    return (long)n;
}

EXPORT long GetPrivateProfileString(const char *section, const char *key, const char *def,
                                    char *buf, int size, const char *file)
{
    return GetPrivateProfileStringA(section, key, def, buf, size, file);
}

EXPORT long WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                                       const char *file)
{
    return ini_set(file, section, key, value ? value : "");
}

EXPORT long WritePrivateProfileString(const char *section, const char *key, const char *value,
                                      const char *file)
{
    return WritePrivateProfileStringA(section, key, value, file);
}

/* Windows' Sleep is not cut short by a signal (Mono's collector and child processes send them). */
EXPORT void Sleep(int milliseconds)
{
    struct timespec left = { milliseconds / 1000, (milliseconds % 1000) * 1000000L };
    while (nanosleep(&left, &left) == -1 && errno == EINTR)
        ;
}

/* Paths here have no short form: an existing path is answered as it is. */
EXPORT long GetShortPathNameA(const char *longpath, char *shortpath, int size)
{
    char path[PATH_LEN];
    map_path(longpath, path);
    if (!is_dir(path) && !is_file(path)) return 0;
    size_t n = strlen(longpath);
    if (n + 1 > (size_t)size) return (long)n + 1;
    memcpy(shortpath, longpath, n + 1);
    return (long)n;
}
