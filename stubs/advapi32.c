/*
 * Stand-in for advapi32.dll: the six registry calls that AltaTor.Quotes.Support.Settings
 * declares and calls (RegOpenKeyA, RegCreateKeyA, RegSetValueExA, RegQueryValueExA,
 * RegDeleteValueA, RegEnumKeyA), built as libadvapi32.so for Mono.
 *
 * HKEY_CURRENT_USER is kept where Mono's own Microsoft.Win32.Registry keeps it, so both ways
 * see the same keys: $HOME/.mono/registry/CurrentUser/, one folder a key (lower-cased), its
 * values in values.xml. Every call reads that file afresh and writes it back at once.
 */
#include <ctype.h>
#include <dirent.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

#define HKEY_CURRENT_USER ((int)0x80000001)
#define REG_SZ 1
#define REG_EXPAND_SZ 2
#define REG_DWORD 4
#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define FIRST_HANDLE 0x1000

/* Opened keys, by handle - FIRST_HANDLE; the callers never close a key. */
static char **keys;
static int key_count;

typedef struct {
    char *name; /* plain text */
    char *type; /* Mono's type name: string, expand, int, ... */
    char *raw;  /* the element's content as it stands in values.xml, NULL when empty */
} value_t;

typedef struct {
    value_t *items;
    int count;
} values_t;

static const char *key_of(int handle)
{
    if (handle == HKEY_CURRENT_USER) return "";
    if (handle < FIRST_HANDLE || handle >= FIRST_HANDLE + key_count) return NULL;
    return keys[handle - FIRST_HANDLE];
}

static int new_handle(const char *key)
{
    keys = realloc(keys, (key_count + 1) * sizeof(char *));
    keys[key_count] = strdup(key);
    return FIRST_HANDLE + key_count++;
}

/* The key below parent named by sub: lower-cased, "\" as "/", no empty levels. */
static char *join_key(const char *parent, const char *sub)
{
    char *key = malloc(strlen(parent) + (sub ? strlen(sub) : 0) + 2), *out = key;
    const char *p;
    for (p = parent; *p; p++) *out++ = *p;
    if (out > key) *out++ = '/';
    for (p = sub; p && *p; p++) {
        char c = *p == '\\' ? '/' : (char)tolower((unsigned char)*p);
        if (c == '/' && (out == key || out[-1] == '/')) continue;
        *out++ = c;
    }
    if (out > key && out[-1] == '/') out--;
    *out = '\0';
    return key;
}

static char *folder_of(const char *key, const char *file)
{
    const char *home = getenv("HOME");
    size_t len = strlen(home ? home : "") + strlen(key) + (file ? strlen(file) : 0) + 40;
    char *path = malloc(len);
    snprintf(path, len, "%s/.mono/registry/CurrentUser%s%s%s%s", home ? home : "",
             *key ? "/" : "", key, file ? "/" : "", file ? file : "");
    return path;
}

static int folder_exists(const char *key)
{
    struct stat st;
    char *path = folder_of(key, NULL);
    int found = stat(path, &st) == 0 && S_ISDIR(st.st_mode);
    free(path);
    return found;
}

static void make_folders(const char *key)
{
    char *path = folder_of(key, NULL), *p;
    for (p = path + 1; *p; p++) {
        if (*p != '/') continue;
        *p = '\0';
        mkdir(path, 0755);
        *p = '/';
    }
    mkdir(path, 0755);
    free(path);
}

static char *escape(const char *text)
{
    char *out = malloc(strlen(text) * 6 + 1), *o = out;
    for (; *text; text++) {
        const char *e = NULL;
        switch (*text) {
        case '&': e = "&amp;"; break;
        case '<': e = "&lt;"; break;
        case '>': e = "&gt;"; break;
        case '"': e = "&quot;"; break;
        case '\'': e = "&apos;"; break;
        }
        if (e) { strcpy(o, e); o += strlen(e); } else *o++ = *text;
    }
    *o = '\0';
    return out;
}

static char *unescape(const char *text, size_t len)
{
    static const char *names[] = {"&amp;", "&lt;", "&gt;", "&quot;", "&apos;"};
    static const char chars[] = "&<>\"'";
    char *out = malloc(len + 1), *o = out;
    size_t i = 0;
    while (i < len) {
        int k, done = 0;
        for (k = 0; k < 5 && text[i] == '&'; k++) {
            size_t n = strlen(names[k]);
            if (i + n <= len && strncmp(text + i, names[k], n) == 0) {
                *o++ = chars[k];
                i += n;
                done = 1;
                break;
            }
        }
        if (!done) *o++ = text[i++];
    }
    *o = '\0';
    return out;
}

/* The text of attribute attr inside the tag that runs from tag to end. */
static char *attribute(const char *tag, const char *end, const char *attr)
{
    size_t n = strlen(attr);
    const char *p;
    for (p = tag; p + n + 2 < end; p++) {
        if (strncmp(p, attr, n) == 0 && p[n] == '=' && p[n + 1] == '"' && isspace((unsigned char)p[-1])) {
            const char *start = p + n + 2, *stop = memchr(start, '"', (size_t)(end - start));
            if (stop) return unescape(start, (size_t)(stop - start));
        }
    }
    return strdup("");
}

static values_t load_values(const char *key)
{
    values_t values = {NULL, 0};
    char *path = folder_of(key, "values.xml"), *text, *p;
    FILE *f = fopen(path, "rb");
    long size;
    free(path);
    if (!f) return values;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 0, SEEK_SET);
    text = calloc((size_t)size + 1, 1);
    if (fread(text, 1, (size_t)size, f) != (size_t)size) size = 0;
    fclose(f);
    text[size] = '\0';
    for (p = strstr(text, "<value"); p; p = strstr(p, "<value")) {
        char *end = strchr(p, '>');
        value_t v;
        if (!isspace((unsigned char)p[6])) { p += 6; continue; }
        if (!end) break;
        v.name = attribute(p, end, "name");
        v.type = attribute(p, end, "type");
        v.raw = NULL;
        if (end[-1] != '/') {
            char *close = strstr(end, "</value>");
            if (!close) close = end + strlen(end);
            v.raw = strndup(end + 1, (size_t)(close - end - 1));
            end = close;
        }
        values.items = realloc(values.items, (values.count + 1) * sizeof(value_t));
        values.items[values.count++] = v;
        p = end;
    }
    free(text);
    return values;
}

static void save_values(const char *key, values_t values)
{
    char *path = folder_of(key, "values.xml");
    char *temporary = malloc(strlen(path) + 8);
    FILE *f;
    int i;
    sprintf(temporary, "%s.new", path);
    f = fopen(temporary, "wb");
    if (f) {
        fputs("<values>\n", f);
        for (i = 0; i < values.count; i++) {
            char *name = escape(values.items[i].name);
            fprintf(f, "<value name=\"%s\"\ntype=\"%s\"", name, values.items[i].type);
            if (values.items[i].raw) fprintf(f, ">%s</value>\n", values.items[i].raw);
            else fputs("/>\n", f);
            free(name);
        }
        fputs("</values>\n", f);
        fclose(f);
        rename(temporary, path);
    }
    free(temporary);
    free(path);
}

static void free_value(value_t *v)
{
    free(v->name);
    free(v->type);
    free(v->raw);
}

static void free_values(values_t values)
{
    int i;
    for (i = 0; i < values.count; i++) free_value(&values.items[i]);
    free(values.items);
}

/* Names match whatever their case, as on Windows. */
static int find_value(values_t values, const char *name)
{
    int i;
    for (i = 0; i < values.count; i++)
        if (strcasecmp(values.items[i].name, name ? name : "") == 0) return i;
    return -1;
}

int RegOpenKeyA(int hKey, const char *lpSubKey, int *phkResult)
{
    const char *parent = key_of(hKey);
    char *key;
    int result = ERROR_SUCCESS;
    *phkResult = 0;
    if (!parent) return ERROR_INVALID_HANDLE;
    key = join_key(parent, lpSubKey);
    if (folder_exists(key)) *phkResult = new_handle(key);
    else result = ERROR_FILE_NOT_FOUND;
    free(key);
    return result;
}

int RegCreateKeyA(int hKey, const char *lpSubKey, int *phkResult)
{
    const char *parent = key_of(hKey);
    char *key;
    *phkResult = 0;
    if (!parent) return ERROR_INVALID_HANDLE;
    key = join_key(parent, lpSubKey);
    make_folders(key);
    *phkResult = new_handle(key);
    free(key);
    return ERROR_SUCCESS;
}

int RegSetValueExA(int hKey, const char *lpValueName, int Reserved, int dwType,
                   const char *lpData, int cbData)
{
    const char *key = key_of(hKey);
    char number[16];
    value_t v;
    values_t values;
    int at;
    (void)Reserved;
    if (!key || !folder_exists(key)) return ERROR_INVALID_HANDLE;
    if (dwType == REG_SZ || dwType == REG_EXPAND_SZ) {
        /* Kept up to its NUL: the caller's cbData counts characters, not UTF-8 bytes. */
        v.type = strdup(dwType == REG_SZ ? "string" : "expand");
        v.raw = lpData && *lpData ? escape(lpData) : NULL;
    } else if (dwType == REG_DWORD) {
        /* The DWORD's bytes come in a string buffer, which ends at its NUL. */
        unsigned char bytes[4] = {0, 0, 0, 0};
        size_t n = lpData ? strlen(lpData) + 1 : 0;
        if (n > (size_t)cbData) n = (size_t)cbData;
        if (n > 4) n = 4;
        if (n) memcpy(bytes, lpData, n);
        snprintf(number, sizeof number, "%d", (int)(bytes[0] | bytes[1] << 8 | bytes[2] << 16 | (unsigned)bytes[3] << 24));
        v.type = strdup("int");
        v.raw = strdup(number);
    } else {
        return ERROR_INVALID_PARAMETER;
    }
    values = load_values(key);
    at = find_value(values, lpValueName);
    if (at < 0) {
        values.items = realloc(values.items, (values.count + 1) * sizeof(value_t));
        at = values.count++;
        v.name = strdup(lpValueName ? lpValueName : "");
    } else {
        v.name = values.items[at].name;
        free(values.items[at].type);
        free(values.items[at].raw);
    }
    values.items[at] = v;
    save_values(key, values);
    free_values(values);
    return ERROR_SUCCESS;
}

int RegQueryValueExA(int hKey, const char *lpValueName, int lpReserved, int *lpType,
                     char *lpData, int *lpcbData)
{
    const char *key = key_of(hKey);
    values_t values;
    char *text;
    int at, size, type, number = 0, result = ERROR_SUCCESS;
    (void)lpReserved;
    if (!key) return ERROR_INVALID_HANDLE;
    values = load_values(key);
    at = find_value(values, lpValueName);
    if (at < 0) {
        free_values(values);
        return ERROR_FILE_NOT_FOUND;
    }
    text = values.items[at].raw ? unescape(values.items[at].raw, strlen(values.items[at].raw)) : strdup("");
    if (strcmp(values.items[at].type, "int") == 0) {
        type = REG_DWORD;
        number = (int)strtol(text, NULL, 10);
        size = 4;
    } else {
        type = strcmp(values.items[at].type, "expand") == 0 ? REG_EXPAND_SZ : REG_SZ;
        size = (int)strlen(text) + 1;
    }
    if (lpType) *lpType = type;
    if (lpData && lpcbData && *lpcbData < size) result = ERROR_MORE_DATA;
    else if (lpData && type == REG_DWORD) memcpy(lpData, &number, 4);
    else if (lpData) memcpy(lpData, text, (size_t)size);
    if (lpcbData) *lpcbData = size;
    free(text);
    free_values(values);
    return result;
}

int RegDeleteValueA(int hKey, const char *lpValueName)
{
    const char *key = key_of(hKey);
    values_t values;
    int at;
    if (!key) return ERROR_INVALID_HANDLE;
    values = load_values(key);
    at = find_value(values, lpValueName);
    if (at >= 0) {
        free_value(&values.items[at]);
        memmove(values.items + at, values.items + at + 1, (values.count - at - 1) * sizeof(value_t));
        values.count--;
        save_values(key, values);
    }
    free_values(values);
    return at >= 0 ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

static int by_name(const void *a, const void *b)
{
    return strcmp(*(char *const *)a, *(char *const *)b);
}

int RegEnumKeyA(int hKey, int dwIndex, char *lpName, int cbName)
{
    const char *key = key_of(hKey);
    char *path, **names = NULL;
    int count = 0, i, result = ERROR_NO_MORE_ITEMS;
    struct dirent *entry;
    DIR *dir;
    if (!key) return ERROR_INVALID_HANDLE;
    path = folder_of(key, NULL);
    dir = opendir(path);
    while (dir && (entry = readdir(dir))) {
        struct stat st;
        char *sub;
        if (entry->d_name[0] == '.') continue;
        sub = folder_of(key, entry->d_name);
        if (stat(sub, &st) == 0 && S_ISDIR(st.st_mode)) {
            names = realloc(names, (count + 1) * sizeof(char *));
            names[count++] = strdup(entry->d_name);
        }
        free(sub);
    }
    if (dir) closedir(dir);
    qsort(names, (size_t)count, sizeof(char *), by_name);
    if (dwIndex >= 0 && dwIndex < count) {
        if ((int)strlen(names[dwIndex]) + 1 > cbName) result = ERROR_MORE_DATA;
        else {
            strcpy(lpName, names[dwIndex]);
            result = ERROR_SUCCESS;
        }
    }
    for (i = 0; i < count; i++) free(names[i]);
    free(names);
    free(path);
    return result;
}
