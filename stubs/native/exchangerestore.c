/* Stand-in for the product's ExchangeRestore64.dll: the members that the two programs call,
   putting backed-up files back on the stand-in server. */
#include "standin.h"
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

EXPORT long long IsExchangeInstalledRest(void) { return server_version(); }
EXPORT int LoadExchangeDllRest(void) { return server_version() != 0; }
EXPORT int FreeExchangeDllRest(void) { return 1; }
EXPORT int SetPrivilegeRst(void) { return 1; }
EXPORT int ReleasePrivilegeRst(void) { return 1; }

/* Copies each database recorded in the backup INI from temp\<group>\<db>\ back to its EDB path
   and its log folder; true when all were copied. */
EXPORT int Restore(const char *temp, const char *ini, long long version)
{
    char file[PATH_LEN], dir[PATH_LEN], value[64], key[1200], name[1024], group[1024], edb[1024], logs[1024];
    (void)version;
    map_path(ini, file);
    map_path(temp, dir);
    if (!is_file(file) || !ini_get(file, "BACKEDUP Databases", "NODB", value, sizeof value)) return 0;
    int count = atoi(value);
    for (int i = 1; i <= count; i++) {
        snprintf(key, sizeof key, "DB%d", i);
        if (!ini_get(file, "BACKEDUP Databases", key, name, sizeof name)) return 0;
        snprintf(key, sizeof key, "%s->Storage Group", name);
        ini_get(file, name, key, group, sizeof group);
        snprintf(key, sizeof key, "%s->Database File Path", name);
        ini_get(file, name, key, edb, sizeof edb);
        snprintf(key, sizeof key, "%s->Database LogFolder Path", name);
        ini_get(file, name, key, logs, sizeof logs);
        char src[PATH_LEN * 2], to[PATH_LEN], *base = strrchr(edb, '\\');
        snprintf(src, sizeof src, "%s/%s/%s/%s", dir, group, name, base ? base + 1 : edb);
        map_path(edb, to);
        if (!copy_file(src, to)) return 0;
        snprintf(src, sizeof src, "%s/%s/%s/Log Files", dir, group, name);
        map_path(logs, to);
        if (copy_folder(src, to) < 0) return 0;
    }
    return count > 0;
}
