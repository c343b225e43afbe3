/* Shared helpers of the native stand-ins: Windows paths on the stand-in server and INI files. */
#include "standin.h"
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

const char *server_root(void)
{
    const char *root = getenv("EXCHANGE_STANDIN");
    return root && *root ? root : NULL;
}

const char *server_ini(char *buf)
{
    const char *root = server_root();
    if (!root) return NULL;
    snprintf(buf, PATH_LEN, "%s/exchange.ini", root);
    return is_file(buf) ? buf : NULL;
}

long long server_version(void)
{
    char ini[PATH_LEN], value[64];
    if (!server_ini(ini) || !ini_get(ini, "Server", "Version", value, sizeof value)) return 0;
    return atoll(value);
}

int is_dir(const char *path) { struct stat st; return stat(path, &st) == 0 && S_ISDIR(st.st_mode); }
int is_file(const char *path) { struct stat st; return stat(path, &st) == 0 && S_ISREG(st.st_mode); }

void map_path(const char *win, char *out)
{
    static const char shadow[] = "\\\\?\\GLOBALROOT\\Device\\";
    const char *root = server_root() ? server_root() : "";
    char raw[PATH_LEN], *p, *q;
    if (strncasecmp(win, shadow, sizeof shadow - 1) == 0)
        snprintf(raw, sizeof raw, "%s/shadows/%s", root, win + sizeof shadow - 1);
    else if (isalpha((unsigned char)win[0]) && win[1] == ':')
        snprintf(raw, sizeof raw, "%s/%c/%s", root, toupper((unsigned char)win[0]), win + 2);
    else
        snprintf(raw, sizeof raw, "%s", win);
    for (p = q = raw; *p; p++) {
        char c = *p == '\\' ? '/' : *p;
        if (c == '/' && q > raw && q[-1] == '/') continue;
        *q++ = c;
    }
    *q = 0;
    /* Resolves each name against the folder that holds it, as MONO_IOMAP=all does. */
    out[0] = 0;
    if (raw[0] == '/') strcpy(out, "/");
    int missing = 0;
    char *next;
    for (p = strtok_r(raw, "/", &next); p; p = strtok_r(NULL, "/", &next)) {
        size_t len = strlen(out);
        if (len && out[len - 1] != '/') strcat(out, "/");
        char try[PATH_LEN];
        snprintf(try, sizeof try, "%s%s", out, p);
        struct stat st;
        if (!missing && stat(try, &st) != 0) {
            DIR *d = opendir(out[0] ? out : ".");
            struct dirent *e;
            missing = 1;
            while (d && (e = readdir(d)))
                if (strcasecmp(e->d_name, p) == 0) { p = e->d_name; missing = 0; break; }
            strcat(out, p);
            if (d) closedir(d);
        } else {
            strcat(out, p);
        }
    }
}

static char *read_all(const char *file)
{
    FILE *f = fopen(file, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *buf = malloc(n + 1);
    buf[fread(buf, 1, n, f)] = 0;
    fclose(f);
    return buf;
}

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Calls back for each line with its section, key and value (key NULL for a section line). */
typedef int (*line_fn)(void *ctx, const char *section, char *key, char *value, const char *line);

static int walk(const char *text, line_fn fn, void *ctx)
{
    char section[1024] = "";
    const char *p = text;
    while (*p) {
        const char *nl = strchr(p, '\n');
        size_t len = nl ? (size_t)(nl - p) : strlen(p);
        char line[8192], copy[8192];
        if (len >= sizeof line) len = sizeof line - 1;
        memcpy(line, p, len);
        line[len] = 0;
        if (len && line[len - 1] == '\r') line[len - 1] = 0;
        strcpy(copy, line);
        char *t = trim(line), *eq;
        int stop = 0;
        if (*t == '[' && strchr(t, ']')) {
            *strchr(t, ']') = 0;
            snprintf(section, sizeof section, "%s", trim(t + 1));
            stop = fn(ctx, section, NULL, NULL, copy);
        } else if ((eq = strchr(t, '=')) != NULL) {
            *eq = 0;
            stop = fn(ctx, section, trim(t), trim(eq + 1), copy);
        } else {
            stop = fn(ctx, section, NULL, NULL, copy);
        }
        if (stop) return 1;
        p = nl ? nl + 1 : p + len;
    }
    return 0;
}

struct get_ctx { const char *section, *key; char *out; size_t size; };

static int get_line(void *c, const char *section, char *key, char *value, const char *line)
{
    struct get_ctx *g = c;
    (void)line;
    if (!key || strcasecmp(section, g->section) || strcasecmp(key, g->key)) return 0;
    snprintf(g->out, g->size, "%s", value);
    return 1;
}

int ini_get(const char *file, const char *section, const char *key, char *out, size_t size)
{
    char path[PATH_LEN];
    map_path(file, path);
    char *text = read_all(path);
    if (!text) return 0;
    struct get_ctx g = { section, key, out, size };
    int found = walk(text, get_line, &g);
    free(text);
    return found;
}

struct sect_ctx { char *out; size_t size, used; int count; };

static int sect_line(void *c, const char *section, char *key, char *value, const char *line)
{
    struct sect_ctx *s = c;
    (void)value;
    size_t len = strlen(section);
    if (key || !strchr(line, '[') || s->used + len + 1 >= s->size) return 0;
    memcpy(s->out + s->used, section, len + 1);
    s->used += len + 1;
    s->count++;
    return 0;
}

int ini_sections(const char *file, char *out, size_t size)
{
    char *text = read_all(file);
    struct sect_ctx s = { out, size, 0, 0 };
    if (text) walk(text, sect_line, &s);
    free(text);
    return s.count;
}

struct set_ctx { const char *section, *key, *value; FILE *f; int in_section, done; };

static int set_line(void *c, const char *section, char *key, char *value, const char *line)
{
    struct set_ctx *s = c;
    (void)value;
    int here = strcasecmp(section, s->section) == 0;
    if (s->in_section && !here && !s->done) {
        fprintf(s->f, "%s=%s\r\n", s->key, s->value);
        s->done = 1;
    }
    s->in_section = here;
    if (here && key && !s->done && strcasecmp(key, s->key) == 0) {
        fprintf(s->f, "%s=%s\r\n", s->key, s->value);
        s->done = 1;
        return 0;
    }
    fprintf(s->f, "%s\r\n", line);
    return 0;
}

int ini_set(const char *file, const char *section, const char *key, const char *value)
{
    char path[PATH_LEN];
    map_path(file, path);
    char *text = read_all(path);
    FILE *f = fopen(path, "wb");
    if (!f) { free(text); return 0; }
    struct set_ctx s = { section, key, value, f, 0, 0 };
    if (text) walk(text, set_line, &s);
    if (!s.done && s.in_section)
        fprintf(f, "%s=%s\r\n", key, value);
    else if (!s.done)
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    fclose(f);
    free(text);
    return 1;
}

int make_dirs(const char *path)
{
    char buf[PATH_LEN];
    snprintf(buf, sizeof buf, "%s", path);
    for (char *p = buf + 1; *p; p++)
        if (*p == '/') { *p = 0; mkdir(buf, 0777); *p = '/'; }
    return mkdir(buf, 0777) == 0 || errno == EEXIST;
}

int copy_file(const char *from, const char *to)
{
    char dir[PATH_LEN];
    snprintf(dir, sizeof dir, "%s", to);
    char *slash = strrchr(dir, '/');
    if (slash && slash != dir) { *slash = 0; make_dirs(dir); }
    FILE *in = fopen(from, "rb");
    if (!in) return 0;
    FILE *out = fopen(to, "wb");
    if (!out) { fclose(in); return 0; }
    char buf[65536];
    size_t n;
    int ok = 1;
    while ((n = fread(buf, 1, sizeof buf, in)) > 0)
        if (fwrite(buf, 1, n, out) != n) ok = 0;
    fclose(in);
    if (fclose(out) != 0) ok = 0;
    return ok;
}

int copy_folder(const char *from, const char *to)
{
    DIR *d = opendir(from);
    struct dirent *e;
    int count = 0;
    if (!d || !make_dirs(to)) { if (d) closedir(d); return -1; }
    while ((e = readdir(d))) {
        char src[PATH_LEN + 256], dst[PATH_LEN + 256];
        snprintf(src, sizeof src, "%s/%s", from, e->d_name);
        snprintf(dst, sizeof dst, "%s/%s", to, e->d_name);
        if (!is_file(src)) continue;
        if (!copy_file(src, dst)) { count = -1; break; }
        count++;
    }
    closedir(d);
    return count;
}
