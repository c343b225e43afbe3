/* Stand-in for the product's ExchangeAPI64.dll: the members that the two programs call, working
   on the stand-in server's files (ROOT/exchange.ini, drive folders and shadow copies). */
#define _GNU_SOURCE
#include "standin.h"
#include <dirent.h>
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/statvfs.h>

#define INFORMATION_STORE "Microsoft Information Store"
#define NAME_LEN 599   /* the callers' smallest output buffer (600 characters) less the NUL */

/* Writes a UTF-8 string into a caller's UTF-16 buffer. */
static void put_wide(uint16_t *out, const char *s)
{
    size_t n = 0;
    const unsigned char *p = (const unsigned char *)s;
    while (*p && n < NAME_LEN) {
        unsigned c = *p++;
        if (c >= 0xE0 && p[0] && p[1]) { c = ((c & 0x0F) << 12) | ((p[0] & 0x3F) << 6) | (p[1] & 0x3F); p += 2; }
        else if (c >= 0xC0 && p[0]) { c = ((c & 0x1F) << 6) | (p[0] & 0x3F); p++; }
        out[n++] = (uint16_t)c;
    }
    out[n] = 0;
}

EXPORT long long IsExchangeInstalled(void) { return server_version(); }
EXPORT int LoadExchangeDll(void) { return server_version() != 0; }
EXPORT int FreeExchangeDll(void) { return 1; }
EXPORT int SetPrivilegeBkp(void) { return 1; }
EXPORT int ReleasePrivilege(void) { return 1; }

EXPORT long long GetServerName(uint16_t *name)
{
    char ini[PATH_LEN], value[1024];
    if (!server_ini(ini) || !ini_get(ini, "Server", "Name", value, sizeof value)) return -1;
    put_wide(name, value);
    return 0;
}

EXPORT long long GetBackupRestoreRegistered(const char *server, uint16_t *apps)
{
    char ini[PATH_LEN], name[1024];
    if (!server_ini(ini) || !server || !ini_get(ini, "Server", "Name", name, sizeof name) || strcasecmp(server, name)) return -1;
    put_wide(apps, INFORMATION_STORE "#");
    return 0;
}

/* Calls back for each database of the server, in the order of exchange.ini. */
typedef void (*db_fn)(const char *ini, const char *db, const char *group, void *ctx);

static int each_database(const char *server, db_fn fn, void *ctx)
{
    char ini[PATH_LEN], names[16384], group[1024], owner[1024];
    if (!server_ini(ini)) return 0;
    int count = ini_sections(ini, names, sizeof names);
    const char *db = names;
    for (int i = 0; i < count; db += strlen(db) + 1, i++) {
        if (strcasecmp(db, "Server") == 0 || !ini_get(ini, db, "StorageGroup", group, sizeof group)) continue;
        if (ini_get(ini, db, "Server", owner, sizeof owner) && strcasecmp(owner, server) == 0)
            fn(ini, db, group, ctx);
    }
    return 1;
}

struct list { char text[4096]; const char *group; };

static void add_group(const char *ini, const char *db, const char *group, void *ctx)
{
    struct list *l = ctx;
    char item[1100];
    (void)ini; (void)db;
    snprintf(item, sizeof item, "#%s#", group);
    char all[4200];
    snprintf(all, sizeof all, "#%s", l->text);
    if (!strcasestr(all, item) && strlen(l->text) + strlen(group) + 2 < sizeof l->text)
        strcat(strcat(l->text, group), "#");
}

static void add_database(const char *ini, const char *db, const char *group, void *ctx)
{
    struct list *l = ctx;
    (void)ini;
    if (strcasecmp(group, l->group) == 0 && strlen(l->text) + strlen(db) + 2 < sizeof l->text)
        strcat(strcat(l->text, db), "#");
}

EXPORT long long GetInstanceNames(const char *server, const char *annotation, uint16_t *names)
{
    struct list l = { "", NULL };
    if (!annotation || strcasecmp(annotation, INFORMATION_STORE) || !each_database(server, add_group, &l)) return -1;
    put_wide(names, l.text);
    return 0;
}

EXPORT long long GetDatabaseDisplaynames(const char *server, const char *annotation, const char *group, uint16_t *names)
{
    struct list l = { "", group };
    if (!annotation || strcasecmp(annotation, INFORMATION_STORE) || !each_database(server, add_database, &l)) return -1;
    put_wide(names, l.text);
    return 0;
}

/* The library's backup INI, beside the library. */
static const char *backup_ini(char *buf)
{
    Dl_info info;
    dladdr((void *)backup_ini, &info);
    snprintf(buf, PATH_LEN, "%s", info.dli_fname);
    char *slash = strrchr(buf, '/');
    strcpy(slash ? slash + 1 : buf, "ExchBackupINI.ini");
    return buf;
}

EXPORT int CreateBkpINIFile(void)
{
    char ini[PATH_LEN];
    FILE *f = fopen(backup_ini(ini), "wb");
    return f && fclose(f) == 0;
}

EXPORT int CopyINIFileToBkpSet(const char *dest)
{
    char ini[PATH_LEN], dir[PATH_LEN], to[PATH_LEN + 32];
    map_path(dest, dir);
    snprintf(to, sizeof to, "%s/ExchBackupINI.ini", dir);
    return copy_file(backup_ini(ini), to);
}

/* Calls back for each of the database's log files (prefix*.log) and/or its checkpoint (prefix.chk)
   in the folder; answers the count, or -1 when the folder cannot be read. */
typedef int (*file_fn)(const char *path, const char *name, void *ctx);

static int each_log(const char *folder, const char *prefix, int logs, int checkpoint, file_fn fn, void *ctx)
{
    DIR *d = opendir(folder);
    struct dirent *e;
    int count = 0;
    size_t plen = strlen(prefix);
    if (!d) return -1;
    while ((e = readdir(d))) {
        size_t n = strlen(e->d_name);
        if (strncasecmp(e->d_name, prefix, plen) || n < plen + 4) continue;
        if (!(logs && !strcasecmp(e->d_name + n - 4, ".log")) && !(checkpoint && !strcasecmp(e->d_name + plen, ".chk"))) continue;
        char path[PATH_LEN + 256];
        snprintf(path, sizeof path, "%s/%s", folder, e->d_name);
        if (fn(path, e->d_name, ctx)) count++;
        else { count = -1; break; }
    }
    closedir(d);
    return count;
}

static int add_size(const char *path, const char *name, void *ctx)
{
    struct stat st;
    (void)name;
    if (stat(path, &st) == 0) *(unsigned long long *)ctx += st.st_size;
    return 1;
}

static int copy_into(const char *path, const char *name, void *ctx)
{
    char to[PATH_LEN + 256];
    snprintf(to, sizeof to, "%s/%s", (const char *)ctx, name);
    return copy_file(path, to);
}

struct db { char edb[1024], logs[1024], prefix[64], edb_path[PATH_LEN], log_path[PATH_LEN]; };

static int read_db(const char *ini, const char *name, struct db *d)
{
    if (!ini_get(ini, name, "EdbFilePath", d->edb, sizeof d->edb) ||
        !ini_get(ini, name, "LogFolderPath", d->logs, sizeof d->logs) ||
        !ini_get(ini, name, "LogFilePrefix", d->prefix, sizeof d->prefix)) return 0;
    map_path(d->edb, d->edb_path);
    map_path(d->logs, d->log_path);
    return 1;
}

/* Backs up the '#'-terminated databases of one storage group into DEST\<group>\<db>\ (EDB) and
   DEST\<group>\<db>\Log Files\ (logs, checkpoint). 0: done; -1: a database that is not in the
   group or a copy that failed; -3: DEST lacks the room. */
EXPORT long long DoBackup(const char *server, const char *annotation, const char *group,
                          const char *databases, const char *dest, const char *trace,
                          const char *log, const char *error, const char *status, long long version)
{
    char ini[PATH_LEN], list[4096], value[1024], dir[PATH_LEN], key[1200], bkini[PATH_LEN];
    struct db d;
    unsigned long long need = 0;
    struct statvfs fs;
    (void)annotation; (void)trace; (void)log; (void)error; (void)status; (void)version;
    if (!server_ini(ini) || !databases) return -1;
    map_path(dest, dir);
    for (int pass = 0; pass < 2; pass++) {
        char *next;
        snprintf(list, sizeof list, "%s", databases);
        for (char *name = strtok_r(list, "#", &next); name; name = strtok_r(NULL, "#", &next)) {
            if (!ini_get(ini, name, "StorageGroup", value, sizeof value) || strcasecmp(value, group) ||
                !ini_get(ini, name, "Server", value, sizeof value) || strcasecmp(value, server) ||
                !read_db(ini, name, &d)) return -1;
            if (pass == 0) {
                add_size(d.edb_path, NULL, &need);
                if (each_log(d.log_path, d.prefix, 1, 1, add_size, &need) < 0) return -1;
                continue;
            }
            char to[PATH_LEN * 2], logs[PATH_LEN * 2];
            const char *file = strrchr(d.edb_path, '/');
            snprintf(to, sizeof to, "%s/%s/%s%s", dir, group, name, file);
            snprintf(logs, sizeof logs, "%s/%s/%s/Log Files", dir, group, name);
            if (!copy_file(d.edb_path, to) || !make_dirs(logs) || each_log(d.log_path, d.prefix, 1, 1, copy_into, logs) < 0)
                return -1;
            if (!ini_get(backup_ini(bkini), "BACKEDUP Databases", "NODB", value, sizeof value)) strcpy(value, "0");
            snprintf(key, sizeof key, "DB%d", atoi(value) + 1);
            ini_set(bkini, "BACKEDUP Databases", key, name);
            snprintf(value, sizeof value, "%d", atoi(key + 2));
            ini_set(bkini, "BACKEDUP Databases", "NODB", value);
            const char *fields[][2] = { { "Storage Group", group }, { "Database File Path", d.edb }, { "Database LogFolder Path", d.logs } };
            for (int f = 0; f < 3; f++) {
                snprintf(key, sizeof key, "%s->%s", name, fields[f][0]);
                ini_set(bkini, name, key, fields[f][1]);
            }
        }
        if (pass == 0 && (make_dirs(dir), statvfs(dir, &fs) == 0) &&
            (unsigned long long)fs.f_bavail * fs.f_frsize < need) return -3;
    }
    return 0;
}

/* The VSS backup of Exchange 2010 (Form1.cs), on shadow copies. */

EXPORT int Filexists(const char *path)
{
    char file[PATH_LEN];
    map_path(path, file);
    return is_file(file);
}

EXPORT int Directoryexists(const char *path)
{
    char dir[PATH_LEN];
    map_path(path, dir);
    return is_dir(dir);
}

/* Copies the EDB to BACKUP\<db>\, where <db> is the last DBn of [BACKEDUP Databases] in
   BACKUP\ExchBackupINI.ini. */
EXPORT int DoEdbBackup(long long handle, const uint16_t *edb, const char *backup, int vss)
{
    char path[PATH_LEN], from[PATH_LEN], ini[PATH_LEN + 32], key[1100], db[1024], to[PATH_LEN * 2];
    size_t n = 0;
    (void)handle; (void)vss;
    while (edb[n] && n < PATH_LEN - 1) { path[n] = (char)edb[n]; n++; }
    path[n] = 0;
    map_path(path, from);
    snprintf(ini, sizeof ini, "%s\\ExchBackupINI.ini", backup);
    if (!ini_get(ini, "BACKEDUP Databases", "NODB", db, sizeof db)) return 0;
    snprintf(key, sizeof key, "DB%s", db);
    if (!ini_get(ini, "BACKEDUP Databases", key, db, sizeof db)) return 0;
    map_path(backup, path);
    snprintf(to, sizeof to, "%s/%s%s", path, db, strrchr(from, '/'));
    return copy_file(from, to);
}

static int copy_logs(const char *from, const char *dest, const char *prefix, int logs, int checkpoint)
{
    char src[PATH_LEN], dir[PATH_LEN], to[PATH_LEN + 16];
    map_path(from, src);
    map_path(dest, dir);
    snprintf(to, sizeof to, "%s/Log Files", dir);
    return make_dirs(to) && each_log(src, prefix, logs, checkpoint, copy_into, to) > 0;
}

/* Copies the <prefix>*.log files to <dest>Log Files\; database is "<db>\<prefix>\<generation>". */
EXPORT int DoLogBackup(const char *dest, const char *logpath, const char *database, int vss)
{
    char prefix[256] = "";
    (void)vss;
    sscanf(database, "%*[^\\]\\%255[^\\]", prefix);
    return copy_logs(logpath, dest, prefix, 1, 0);
}

/* Copies <prefix>.chk to <dest>Log Files\; chkprefix is "<prefix>\<db>". */
EXPORT int DoCheckFileBackup(const char *logpath, const char *dest, const char *chkprefix, int version)
{
    char prefix[256] = "";
    (void)version;
    sscanf(chkprefix, "%255[^\\]", prefix);
    return copy_logs(logpath, dest, prefix, 0, 1);
}
