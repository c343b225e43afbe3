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

/* The backup INI names each database's paths as "<db>-><what>" in the database's section. */
static int db_path(const char *ini, const char *db, const char *what, char *out, size_t size)
{
    char key[1200];
    snprintf(key, sizeof key, "%s->%s", db, what);
    return ini_get(ini, db, key, out, size);
}

/* Copies the EDB from BACKUP\<db>\ to the INI's <db>->Database File Path (Form1.cs's VSS
   restore; Restore below too). */
EXPORT int RestoreEDBFile(long long handle, const char *folder, const char *db, const char *ini, int version, int vss)
{
    char edb[1024], from[PATH_LEN], to[PATH_LEN], *base;
    (void)handle; (void)version; (void)vss;
    if (!db_path(ini, db, "Database File Path", edb, sizeof edb)) return 0;
    base = strrchr(edb, '\\');
    map_path(folder, from);
    snprintf(from + strlen(from), sizeof from - strlen(from), "/%s", base ? base + 1 : edb);
    map_path(edb, to);
    return copy_file(from, to);
}

/* Copies BACKUP\<db>\Log Files\ to the INI's <db>->Database LogFolder Path. */
EXPORT int Exchange2010LogfileRestore(const char *logs, const char *db, const char *ini, int vss)
{
    char folder[1024], from[PATH_LEN], to[PATH_LEN];
    (void)vss;
    if (!db_path(ini, db, "Database LogFolder Path", folder, sizeof folder)) return 0;
    map_path(logs, from);
    map_path(folder, to);
    return copy_folder(from, to) > 0;
}

/* Copies each database recorded in the backup INI from temp\<group>\<db>\ back to its EDB path
   and its log folder; true when all were copied. */
EXPORT int Restore(const char *temp, const char *ini, long long version)
{
    char file[PATH_LEN], dir[PATH_LEN], value[64], key[32], name[1024], group[1024], logs[1024];
    map_path(ini, file);
    map_path(temp, dir);
    if (!is_file(file) || !ini_get(file, "BACKEDUP Databases", "NODB", value, sizeof value)) return 0;
    int count = atoi(value);
    for (int i = 1; i <= count; i++) {
        snprintf(key, sizeof key, "DB%d", i);
        if (!ini_get(file, "BACKEDUP Databases", key, name, sizeof name)) return 0;
        db_path(file, name, "Storage Group", group, sizeof group);
        db_path(file, name, "Database LogFolder Path", logs, sizeof logs);
        char src[PATH_LEN * 2], to[PATH_LEN];
        snprintf(src, sizeof src, "%s/%s/%s", dir, group, name);
        if (!RestoreEDBFile(0, src, name, file, (int)version, 0)) return 0;
        snprintf(src, sizeof src, "%s/%s/%s/Log Files", dir, group, name);
        map_path(logs, to);
        if (copy_folder(src, to) < 0) return 0;
    }
    return count > 0;
}
