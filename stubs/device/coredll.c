/*
 * Stand-in for the Pocket PC's system library coredll, reached through P/Invoke (Declare and
 * DllImport marshal strings as UTF-8 char*). A registry kept in a text file inside the device
 * folder, local memory below 2 GB as on the 32-bit device, file names that match in any case as
 * on the device, and plain stand-ins for the device shell's windows and tray.
 *
 * Registry file (COREDLL_REGISTRY): one value a line, "key<TAB>name<TAB>type<TAB>hex bytes", the
 * key being the root in hex and the lower-cased path, for example "80000002\software\x".
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <limits.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/mman.h>
#include <sys/stat.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define MAX_NAME 512

typedef struct { char key[MAX_NAME]; char name[MAX_NAME]; int type; int size; unsigned char *data; } value_t;

static value_t *values;
static int value_count;
static int loaded;
static char *keys[256];          /* open handles: handle h is keys[h - 1] */

static void make_key(char *out, int root, const char *path)
{
    int n = snprintf(out, MAX_NAME, "%08x\\%s", (unsigned)root, path ? path : "");
    for (int i = 0; i < n && out[i]; i++) out[i] = (char)tolower((unsigned char)out[i]);
    while (n > 9 && out[n - 1] == '\\') out[--n] = 0;
}

static void load_registry(void)
{
    const char *file = getenv("COREDLL_REGISTRY");
    char line[4 * MAX_NAME + 65536];
    FILE *f;
    loaded = 1;
    if (!file || !(f = fopen(file, "r"))) return;
    while (fgets(line, sizeof line, f)) {
        char *key = strtok(line, "\t\n"), *name = strtok(NULL, "\t\n");
        char *type = strtok(NULL, "\t\n"), *hex = strtok(NULL, "\t\n");
        if (!key || !name || !type) continue;
        values = realloc(values, (value_count + 1) * sizeof *values);
        value_t *v = &values[value_count++];
        snprintf(v->key, MAX_NAME, "%s", key);
        snprintf(v->name, MAX_NAME, "%s", strcmp(name, "@") ? name : "");
        v->type = atoi(type);
        v->size = hex ? (int)strlen(hex) / 2 : 0;
        v->data = malloc(v->size + 1);
        for (int i = 0; i < v->size; i++) sscanf(hex + 2 * i, "%2hhx", &v->data[i]);
    }
    fclose(f);
}

static void save_registry(void)
{
    const char *file = getenv("COREDLL_REGISTRY");
    FILE *f;
    if (!file || !(f = fopen(file, "w"))) return;
    for (int i = 0; i < value_count; i++) {
        fprintf(f, "%s\t%s\t%d\t", values[i].key, values[i].name[0] ? values[i].name : "@", values[i].type);
        for (int j = 0; j < values[i].size; j++) fprintf(f, "%02x", values[i].data[j]);
        fputc('\n', f);
    }
    fclose(f);
}

static int key_exists(const char *key)
{
    size_t n = strlen(key);
    for (int i = 0; i < value_count; i++)
        if (!strncmp(values[i].key, key, n) && (!values[i].key[n] || values[i].key[n] == '\\')) return 1;
    return 0;
}

static value_t *find_value(const char *key, const char *name)
{
    for (int i = 0; i < value_count; i++)
        if (!strcmp(values[i].key, key) && !strcasecmp(values[i].name, name ? name : "")) return &values[i];
    return NULL;
}

static const char *handle_key(int h)
{
    return h > 0 && h <= 256 ? keys[h - 1] : NULL;
}

static int open_handle(const char *key)
{
    for (int i = 0; i < 256; i++)
        if (!keys[i]) { keys[i] = strdup(key); return i + 1; }
    return 0;
}

/* A key that exists only by its values gets an empty marker value, so that it is kept. */
int RegCreateKeyExW(int root, const char *subkey, int reserved, const char *cls, int options,
                    int sam, int *security, int *result, int *disposition)
{
    char key[MAX_NAME];
    if (!loaded) load_registry();
    make_key(key, root, subkey);
    if (disposition) *disposition = key_exists(key) ? 2 : 1;
    if (!key_exists(key)) {
        values = realloc(values, (value_count + 1) * sizeof *values);
        value_t *v = &values[value_count++];
        snprintf(v->key, MAX_NAME, "%s", key);
        v->name[0] = 0; v->type = 0; v->size = 0; v->data = NULL;
        save_registry();
    }
    *result = open_handle(key);
    return 0;
}

int RegOpenKeyExW(int root, const char *subkey, int options, int sam, int *result)
{
    char key[MAX_NAME];
    if (!loaded) load_registry();
    make_key(key, root, subkey);
    if (!key_exists(key)) { *result = 0; return ERROR_FILE_NOT_FOUND; }
    *result = open_handle(key);
    return 0;
}

int RegQueryValueExW(int h, const char *name, int reserved, int *type, unsigned char *data, int *size)
{
    value_t *v;
    if (!handle_key(h)) return ERROR_INVALID_HANDLE;
    if (!(v = find_value(handle_key(h), name)) || !v->type) return ERROR_FILE_NOT_FOUND;
    if (type) *type = v->type;
    if (data && *size < v->size) { *size = v->size; return ERROR_MORE_DATA; }
    if (data) memcpy(data, v->data, v->size);
    *size = v->size;
    return 0;
}

int RegSetValueExW(int h, const char *name, int reserved, int type, const unsigned char *data, int size)
{
    value_t *v;
    if (!handle_key(h)) return ERROR_INVALID_HANDLE;
    if (!(v = find_value(handle_key(h), name))) {
        values = realloc(values, (value_count + 1) * sizeof *values);
        v = &values[value_count++];
        snprintf(v->key, MAX_NAME, "%s", handle_key(h));
        snprintf(v->name, MAX_NAME, "%s", name ? name : "");
        v->data = NULL;
    }
    v->type = type;
    v->size = size;
    v->data = realloc(v->data, size + 1);
    memcpy(v->data, data, size);
    save_registry();
    return 0;
}

int RegCloseKey(int h)
{
    if (!handle_key(h)) return ERROR_INVALID_HANDLE;
    free(keys[h - 1]);
    keys[h - 1] = NULL;
    return 0;
}

/* The device is 32-bit and the programs keep addresses in Int32, so memory comes from below 2 GB. */
void *LocalAlloc(int flags, int bytes)
{
    size_t size = (size_t)bytes + 16;
    for (uintptr_t hint = 0x10000000; hint < 0x80000000u; hint += 0x1000000) {
        char *p = mmap((void *)hint, size, PROT_READ | PROT_WRITE,
                       MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
        if (p == MAP_FAILED) continue;
        if ((uintptr_t)p + size > 0x80000000u) { munmap(p, size); continue; }   /* a kernel that took it as a hint */
        *(size_t *)p = size;
        return p + 16;
    }
    return NULL;
}

void *LocalFree(void *mem)
{
    if (mem) munmap((char *)mem - 16, *(size_t *)((char *)mem - 16));
    return NULL;
}

/* The device shell's windows and tray: there are none here. */
int RegisterWindowMessage(const char *name)
{
    static char *names[256];
    int i;
    for (i = 0; i < 256 && names[i]; i++)
        if (!strcmp(names[i], name)) return 0xC000 + i;
    if (i == 256) return 0;
    names[i] = strdup(name);
    return 0xC000 + i;
}

void *ExtractIconEx(const char *file, int index, void *large, void **small, int icons) { return NULL; }
void *DestroyIcon(void *icon) { return (void *)1; }
int Shell_NotifyIcon(int message, void *data) { return 1; }
void *FindWindow(const char *cls, const char *title) { return NULL; }
int SetForegroundWindow(void *hwnd) { return hwnd != NULL; }
int SendMessageW(void *hwnd, int msg, int wparam, int lparam) { return 0; }

/*
 * The device's file names match in any case. The run script preloads this library, so that the C
 * library's path calls that Mono and SQLite make come here first. A path that exists as written is
 * passed on untouched; otherwise each name is matched in any case against its folder's entries, and
 * a name with no match stays as written, so that a new file or folder gets the name asked for.
 */
static const char *device_path(const char *path, char *out)
{
    struct stat st;
    size_t n = 0;
    if (!path || !*path || strlen(path) >= PATH_MAX || !fstatat(AT_FDCWD, path, &st, AT_SYMLINK_NOFOLLOW)) return path;
    for (const char *p = path; *p; ) {
        size_t len = *p == '/' ? 1 : strcspn(p, "/");
        memcpy(out + n, p, len);
        out[n + len] = 0;
        if (*p != '/' && fstatat(AT_FDCWD, out, &st, AT_SYMLINK_NOFOLLOW)) {
            out[n] = 0;
            int fd = openat(AT_FDCWD, n ? out : ".", O_RDONLY | O_DIRECTORY);
            DIR *dir = fd < 0 ? NULL : fdopendir(fd);
            struct dirent *entry;
            memcpy(out + n, p, len);
            while (dir && (entry = readdir(dir)))
                if (strlen(entry->d_name) == len && !strncasecmp(entry->d_name, p, len)) { memcpy(out + n, entry->d_name, len); break; }
            if (dir) closedir(dir); else if (fd >= 0) close(fd);
        }
        n += len;
        p += len;
    }
    return out;
}

#define NEXT(name) static __typeof__(name) *next; char device[PATH_MAX]; \
    if (!next) next = (__typeof__(name) *)dlsym(RTLD_NEXT, #name)
#define PATH_CALL(type, name, params, ...) type name params { NEXT(name); return next(__VA_ARGS__); }

#define OPEN_CALL(name) int name(const char *path, int flags, ...) \
{ \
    va_list args; \
    mode_t mode = 0; \
    NEXT(name); \
    if (__OPEN_NEEDS_MODE(flags)) { va_start(args, flags); mode = va_arg(args, int); va_end(args); } \
    return next(device_path(path, device), flags, mode); \
}

OPEN_CALL(open)
OPEN_CALL(open64)
PATH_CALL(int, stat, (const char *path, struct stat *st), device_path(path, device), st)
PATH_CALL(int, stat64, (const char *path, struct stat64 *st), device_path(path, device), st)
PATH_CALL(int, lstat, (const char *path, struct stat *st), device_path(path, device), st)
PATH_CALL(int, lstat64, (const char *path, struct stat64 *st), device_path(path, device), st)
PATH_CALL(int, access, (const char *path, int mode), device_path(path, device), mode)
PATH_CALL(int, unlink, (const char *path), device_path(path, device))
PATH_CALL(int, mkdir, (const char *path, mode_t mode), device_path(path, device), mode)
PATH_CALL(DIR *, opendir, (const char *path), device_path(path, device))

int link(const char *from, const char *to)
{
    char device_to[PATH_MAX];
    NEXT(link);
    return next(device_path(from, device), device_path(to, device_to));
}
