/* Shared helpers of the native stand-ins: Windows paths on the stand-in server and INI files. */
#ifndef STANDIN_H
#define STANDIN_H
#include <stddef.h>

#define EXPORT __attribute__((visibility("default")))
#define PATH_LEN 4096

/* Maps a Windows path (drive letter, shadow copy device or a path of this machine written with
   backslashes) to this machine's path, matching each existing name case-insensitively. */
void map_path(const char *win, char *out);
/* The stand-in server's folder, or NULL when no Exchange is installed here. */
const char *server_root(void);
/* The stand-in server's exchange.ini, or NULL when none. */
const char *server_ini(char *buf);
/* [Server] Version of the stand-in server: 0 when none is installed. */
long long server_version(void);
/* Copies the files of a folder into another, creating it; answers the count or -1. */
int copy_folder(const char *from, const char *to);
/* Reads a key; copies the trimmed value and answers 1 when found, else 0. */
int ini_get(const char *file, const char *section, const char *key, char *out, size_t size);
/* Adds or replaces a key, creating the file and the section as needed; 0 when it cannot write. */
int ini_set(const char *file, const char *section, const char *key, const char *value);
/* Names of the sections of an INI file, each followed by NUL; answers the count. */
int ini_sections(const char *file, char *out, size_t size);
/* Copies one file, creating the destination's folders; 1 when copied. */
int copy_file(const char *from, const char *to);
int make_dirs(const char *path);
int is_dir(const char *path);
int is_file(const char *path);
#endif
