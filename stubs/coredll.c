/* Stand-in for the device's coredll.dll (Windows CE), with only the calls PSCommon makes: the
 * registry functions and CeRunAppAtTime. Not the device: a plain replacement so the library runs
 * here. Registry keys and values live in a text file, so a second start sees what the first wrote;
 * its path is $COREDLL_REGISTRY (default /var/tmp/coredll-registry.txt). A key is a line holding
 * its path, the root as its number ("-2147483647\ControlPanel\Owner"); a value is a line
 * "path<TAB>name<TAB>type<TAB>hex data". Names match case-insensitively. CeRunAppAtTime keeps one
 * line "app<TAB>yyyy-mm-dd hh:mm:ss" an app in $COREDLL_RUNAPPAT
 * (default /var/tmp/coredll-runappat.txt). Both paths are read at each call. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define MAX_LINES 4096
#define MAX_HANDLES 256
#define PATH_SIZE 1024

static char *lines[MAX_LINES];
static int count;
static char *handles[MAX_HANDLES];

static const char *file_path(const char *variable, const char *fallback)
{
    const char *path = getenv(variable);
    return path && *path ? path : fallback;
}

static const char *registry_file(void) { return file_path("COREDLL_REGISTRY", "/var/tmp/coredll-registry.txt"); }

static void load(const char *path)
{
    char buffer[8192];
    FILE *f = fopen(path, "r");
    while (count) free(lines[--count]);
    if (!f) return;
    while (count < MAX_LINES && fgets(buffer, sizeof buffer, f)) {
        buffer[strcspn(buffer, "\n")] = 0;
        lines[count++] = strdup(buffer);
    }
    fclose(f);
}

static void save(const char *path)
{
    FILE *f = fopen(path, "w");
    if (!f) return;
    for (int i = 0; i < count; i++) fprintf(f, "%s\n", lines[i]);
    fclose(f);
}

static void remove_line(int i)
{
    free(lines[i]);
    memmove(lines + i, lines + i + 1, (--count - i) * sizeof *lines);
}

static void add_line(char *line)
{
    if (count < MAX_LINES) lines[count++] = line; else free(line);
}

/* The line of key path (name NULL) or of its value name, or -1. */
static int find(const char *path, const char *name)
{
    size_t k = strlen(path), n = name ? strlen(name) : 0;
    for (int i = 0; i < count; i++) {
        const char *line = lines[i];
        if (strncasecmp(line, path, k)) continue;
        if (name ? line[k] == '\t' && !strncasecmp(line + k + 1, name, n) && line[k + 1 + n] == '\t' : !line[k])
            return i;
    }
    return -1;
}

/* The path of an open handle or root key, with sub appended; 0 for a bad handle. */
static int key_path(int hKey, const char *sub, char *path)
{
    if (hKey >= (int)0x80000000 && hKey <= (int)0x80000003) sprintf(path, "%d", hKey);
    else if (hKey > 0 && hKey <= MAX_HANDLES && handles[hKey - 1]) strcpy(path, handles[hKey - 1]);
    else return 0;
    if (sub && *sub) snprintf(path + strlen(path), PATH_SIZE - strlen(path), "\\%s", sub);
    return 1;
}

static int open_handle(const char *path, int *phkResult)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!handles[i]) {
            handles[i] = strdup(path);
            *phkResult = i + 1;
            return 0;
        }
    return ERROR_INVALID_HANDLE;
}

/* Adds the key and its missing parents below the root. */
static void add_key(char *path)
{
    char *last = strrchr(path, '\\');
    if (!last || find(path, NULL) >= 0) return;
    *last = 0;
    add_key(path);
    *last = '\\';
    add_line(strdup(path));
}

int RegOpenKeyExW(int hKey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    char path[PATH_SIZE];
    load(registry_file());
    if (!key_path(hKey, lpSubKey, path)) return ERROR_INVALID_HANDLE;
    if (find(path, NULL) < 0) return ERROR_FILE_NOT_FOUND;
    return open_handle(path, phkResult);
}

int RegCreateKeyExW(int hKey, const char *lpSubKey, int lpReserved, const char *lpClass, int dwOptions,
                    int samDesired, int *lpSecurityAttributes, int *phkResult, int *lpdwDisposition)
{
    char path[PATH_SIZE];
    load(registry_file());
    if (!key_path(hKey, lpSubKey, path)) return ERROR_INVALID_HANDLE;
    *lpdwDisposition = find(path, NULL) < 0 ? 1 : 2; /* REG_CREATED_NEW_KEY : REG_OPENED_EXISTING_KEY */
    add_key(path);
    save(registry_file());
    return open_handle(path, phkResult);
}

int RegQueryValueExW(int hKey, const char *lpValueName, int lpReserved, int *lpType, unsigned char *lpData, int *lpcbData)
{
    char path[PATH_SIZE];
    int i, size;
    const char *type, *hex;
    load(registry_file());
    if (!key_path(hKey, NULL, path)) return ERROR_INVALID_HANDLE;
    if ((i = find(path, lpValueName)) < 0) return ERROR_FILE_NOT_FOUND;
    type = lines[i] + strlen(path) + strlen(lpValueName) + 2;
    hex = strchr(type, '\t') + 1;
    size = strlen(hex) / 2;
    *lpType = atoi(type);
    if (lpData && *lpcbData < size) {
        *lpcbData = size;
        return ERROR_MORE_DATA;
    }
    for (int j = 0; lpData && j < size; j++) sscanf(hex + 2 * j, "%2hhx", lpData + j);
    *lpcbData = size;
    return 0;
}

int RegSetValueExW(int hKey, const char *lpValueName, int lpReserved, int dwType, const unsigned char *lpData, int cbData)
{
    char path[PATH_SIZE], *line;
    int i, n;
    load(registry_file());
    if (!key_path(hKey, NULL, path)) return ERROR_INVALID_HANDLE;
    if ((i = find(path, lpValueName)) >= 0) remove_line(i);
    line = malloc(strlen(path) + strlen(lpValueName) + 2 * cbData + 16);
    n = sprintf(line, "%s\t%s\t%d\t", path, lpValueName, dwType);
    for (int j = 0; j < cbData; j++) sprintf(line + n + 2 * j, "%02x", lpData[j]);
    add_line(line);
    save(registry_file());
    return 0;
}

int RegDeleteValue(int hKey, const char *lpValueName)
{
    char path[PATH_SIZE];
    int i;
    load(registry_file());
    if (!key_path(hKey, NULL, path)) return ERROR_INVALID_HANDLE;
    if ((i = find(path, lpValueName)) < 0) return ERROR_FILE_NOT_FOUND;
    remove_line(i);
    save(registry_file());
    return 0;
}

int RegCloseKey(int hKey)
{
    if (hKey <= 0 || hKey > MAX_HANDLES || !handles[hKey - 1]) return ERROR_INVALID_HANDLE;
    free(handles[hKey - 1]);
    handles[hKey - 1] = NULL;
    return 0;
}

/* The direct subkey at dwIndex, in the order the keys were made. */
int RegEnumKeyExW(int hKey, int dwIndex, char *lpName, int *lpcbName, int lpReserved, char *lpClass,
                  int *lpcbClass, void *lpftLastWriteTime)
{
    char path[PATH_SIZE];
    size_t k;
    load(registry_file());
    if (!key_path(hKey, NULL, path)) return ERROR_INVALID_HANDLE;
    k = strlen(path);
    for (int i = 0; i < count; i++) {
        const char *line = lines[i];
        if (strncasecmp(line, path, k) || line[k] != '\\' || strpbrk(line + k + 1, "\\\t") || dwIndex-- > 0)
            continue;
        if ((int)strlen(line + k + 1) >= *lpcbName) return ERROR_MORE_DATA;
        strcpy(lpName, line + k + 1);
        *lpcbName = strlen(lpName);
        return 0;
    }
    return ERROR_NO_MORE_ITEMS;
}

/* SYSTEMTIME: year, month, day of week, day, hour, minute, second, milliseconds. NULL cancels. */
int CeRunAppAtTime(const char *pwszAppName, const short *lpTime)
{
    const char *file = file_path("COREDLL_RUNAPPAT", "/var/tmp/coredll-runappat.txt");
    size_t k = strlen(pwszAppName);
    char *line;
    load(file);
    for (int i = count - 1; i >= 0; i--)
        if (!strncasecmp(lines[i], pwszAppName, k) && lines[i][k] == '\t') remove_line(i);
    if (lpTime) {
        line = malloc(k + 32);
        sprintf(line, "%s\t%04d-%02d-%02d %02d:%02d:%02d", pwszAppName, lpTime[0], lpTime[1], lpTime[3], lpTime[4],
                lpTime[5], lpTime[6]);
        add_line(line);
    }
    save(file);
    return 1;
}
