/* Stand-in for a Windows CE device's coredll.dll: the operating system is not rebuilt here.
 * It holds only the functions that 002_SendToCOM/src/CReg.cs, 003_UninstallSerialPenmount/src/CReg.vb
 * and Reset.vb call. Strings are UTF-16, as on CE.
 * The registry hands on to the store of Mono's Microsoft.Win32.Registry, so that both see one
 * registry: HKEY_LOCAL_MACHINE is the folder $MONO_REGISTRY_PATH/LocalMachine (default
 * /etc/mono/registry), a key is a folder with a lower-case name, its values sit in values.xml.
 * ActivateDevice and DeactivateDevice keep HKLM\Drivers\Active as CE's device manager does;
 * KernelIoControl only tells that the device would restart. */
#define _XOPEN_SOURCE 700
#include <dirent.h>
#include <ftw.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef uint32_t DWORD;
typedef int32_t LONG;

enum { ERROR_SUCCESS = 0, ERROR_FILE_NOT_FOUND = 2, ERROR_ACCESS_DENIED = 5, ERROR_INVALID_HANDLE = 6,
       ERROR_INVALID_DATA = 13, ERROR_OUTOFMEMORY = 14, ERROR_INVALID_PARAMETER = 87,
       ERROR_MORE_DATA = 234, ERROR_NO_MORE_ITEMS = 259 };
enum { REG_SZ = 1, REG_EXPAND_SZ = 2, REG_DWORD = 4 };
enum { REG_CREATED_NEW_KEY = 1, REG_OPENED_EXISTING_KEY = 2 };
#define HKEY_LOCAL_MACHINE 0x80000002u
#define IOCTL_HAL_REBOOT 0x0101003Cu /* CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS) */
#define MAX_KEYS 4096

static char *open_keys[MAX_KEYS]; /* handle N (1 and up) is the folder of open key N */

/* ---- strings ---- */

static char *utf8_of(const WCHAR *w, size_t max_units)
{
    size_t n = 0, i;
    char *s, *p;
    if (!w) return strdup("");
    while (n < max_units && w[n]) n++;
    s = p = malloc(n * 3 + 1);
    for (i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | c >> 6); *p++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *p++ = (char)(0xE0 | c >> 12); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xF0 | c >> 18); *p++ = (char)(0x80 | (c >> 12 & 0x3F)); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    return s;
}

/* UTF-16 of s with its terminator; *units counts the terminator too. */
static WCHAR *utf16_of(const char *s, size_t *units)
{
    const unsigned char *p = (const unsigned char *)s;
    WCHAR *w = malloc((strlen(s) + 1) * sizeof(WCHAR) * 2), *q = w;
    while (*p) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        c &= more == 3 ? 0x07 : more == 2 ? 0x0F : more == 1 ? 0x1F : 0x7F;
        while (more-- && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (c >= 0x10000) { c -= 0x10000; *q++ = (WCHAR)(0xD800 + (c >> 10)); *q++ = (WCHAR)(0xDC00 + (c & 0x3FF)); }
        else *q++ = (WCHAR)c;
    }
    *q++ = 0;
    *units = (size_t)(q - w);
    return w;
}

static char *xml_escape(const char *s)
{
    char *r = malloc(strlen(s) * 6 + 1), *p = r;
    for (; *s; s++) {
        const char *e = *s == '&' ? "&amp;" : *s == '<' ? "&lt;" : *s == '>' ? "&gt;" : *s == '"' ? "&quot;" : *s == '\'' ? "&apos;" : NULL;
        if (e) p = stpcpy(p, e); else *p++ = *s;
    }
    *p = 0;
    return r;
}

static char *xml_unescape(const char *s, size_t n)
{
    static const char *ent[][2] = { { "&amp;", "&" }, { "&lt;", "<" }, { "&gt;", ">" }, { "&quot;", "\"" }, { "&apos;", "'" } };
    char *r = malloc(n + 1), *p = r;
    size_t i = 0, k;
    while (i < n) {
        for (k = 0; k < 5; k++)
            if (!strncmp(s + i, ent[k][0], strlen(ent[k][0]))) break;
        if (k < 5) { *p++ = ent[k][1][0]; i += strlen(ent[k][0]); }
        else *p++ = s[i++];
    }
    *p = 0;
    return r;
}

/* ---- keys: folders ---- */

static char *hklm_dir(void)
{
    const char *root = getenv("MONO_REGISTRY_PATH");
    char *d = malloc(strlen(root ? root : "/etc/mono/registry") + 16);
    sprintf(d, "%s/LocalMachine", root ? root : "/etc/mono/registry");
    return d;
}

static int is_hklm(intptr_t h) { return (uint32_t)h == HKEY_LOCAL_MACHINE; }

/* The folder of a subkey path (UTF-8, backslashes) under the folder base; empty parts are skipped. */
static char *join(const char *base, const char *sub)
{
    char *d = malloc(strlen(base) + strlen(sub) + 2), *p = stpcpy(d, base);
    int part_start = 1;
    for (; *sub; sub++) {
        if (*sub == '\\') { part_start = 1; continue; }
        if (part_start) *p++ = '/';
        part_start = 0;
        *p++ = (*sub >= 'A' && *sub <= 'Z') ? (char)(*sub + 32) : *sub;
    }
    *p = 0;
    return d;
}

/* The folder of key h's subkey sub, or NULL for a bad handle. */
static char *key_dir(intptr_t h, const WCHAR *sub)
{
    char *base = is_hklm(h) ? hklm_dir() : (h > 0 && h < MAX_KEYS && open_keys[h]) ? strdup(open_keys[h]) : NULL;
    char *s, *d;
    if (!base) return NULL;
    s = utf8_of(sub, (size_t)-1);
    d = join(base, s);
    free(base);
    free(s);
    return d;
}

/* The path of the entry name in folder d. */
static char *child(const char *d, const char *name)
{
    char *path = malloc(strlen(d) + strlen(name) + 2);
    sprintf(path, "%s/%s", d, name);
    return path;
}

static int is_dir(const char *d)
{
    struct stat st;
    return stat(d, &st) == 0 && S_ISDIR(st.st_mode);
}

static int make_dirs(char *d)
{
    char *p;
    for (p = d + 1; *p; p++)
        if (*p == '/') { *p = 0; mkdir(d, 0755); *p = '/'; }
    mkdir(d, 0755);
    return is_dir(d);
}

static LONG open_key(char *d, intptr_t *out)
{
    intptr_t h;
    for (h = 1; h < MAX_KEYS && open_keys[h]; h++) ;
    if (h == MAX_KEYS) { free(d); return ERROR_OUTOFMEMORY; }
    open_keys[h] = d;
    *out = h;
    return ERROR_SUCCESS;
}

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    (void)st; (void)flag; (void)ftw;
    return remove(path);
}

/* The names of the subfolders of d, sorted; returns their count. */
static int subkeys(const char *d, struct dirent ***list)
{
    struct dirent **all;
    int n = scandir(d, &all, NULL, alphasort), i, k = 0;
    char *path;
    for (i = 0; i < n; i++) {
        path = child(d, all[i]->d_name);
        if (strcmp(all[i]->d_name, ".") && strcmp(all[i]->d_name, "..") && is_dir(path)) all[k++] = all[i];
        else free(all[i]);
        free(path);
    }
    *list = n < 0 ? NULL : all;
    return k;
}

static void free_list(struct dirent **list, int n)
{
    while (n--) free(list[n]);
    free(list);
}

/* ---- values: values.xml in Mono's form ---- */

typedef struct { char *name, *type, *text; } Value; /* text: the element's content as it stands in the file */
typedef struct { Value *v; int n; } Values;

static char *attr(const char *tag, const char *end, const char *key)
{
    char pat[16];
    const char *a, *q;
    sprintf(pat, "%s=\"", key);
    a = strstr(tag, pat);
    if (!a || a > end) return NULL;
    a += strlen(pat);
    q = strchr(a, '"');
    return xml_unescape(a, (size_t)(q - a));
}

static void load_values(const char *d, Values *vs)
{
    char *file = child(d, "values.xml"), *xml = NULL, *p;
    FILE *f;
    long len;
    vs->v = NULL;
    vs->n = 0;
    f = fopen(file, "rb");
    free(file);
    if (!f) return;
    fseek(f, 0, SEEK_END);
    len = ftell(f);
    rewind(f);
    xml = calloc(1, (size_t)len + 1);
    if (fread(xml, 1, (size_t)len, f) != (size_t)len) len = 0;
    fclose(f);
    for (p = strstr(xml, "<value "); p; p = strstr(p, "<value ")) {
        char *gt = strchr(p, '>'), *close;
        Value *v;
        if (!gt) break;
        vs->v = realloc(vs->v, sizeof(Value) * (size_t)(vs->n + 1));
        v = &vs->v[vs->n++];
        v->name = attr(p, gt, "name");
        v->type = attr(p, gt, "type");
        if (!v->name) v->name = strdup("");
        if (!v->type) v->type = strdup("string");
        if (gt[-1] == '/') { v->text = strdup(""); p = gt; continue; }
        close = strstr(gt, "</value>");
        if (!close) close = gt + strlen(gt);
        v->text = strndup(gt + 1, (size_t)(close - gt - 1));
        p = close;
    }
    free(xml);
}

static LONG save_values(const char *d, Values *vs)
{
    char *file = child(d, "values.xml"), *name;
    FILE *f;
    int i;
    f = fopen(file, "w");
    free(file);
    if (!f) return ERROR_ACCESS_DENIED;
    fputs("<values>\n", f);
    for (i = 0; i < vs->n; i++) {
        name = xml_escape(vs->v[i].name);
        fprintf(f, "<value name=\"%s\" type=\"%s\">%s</value>\n", name, vs->v[i].type, vs->v[i].text);
        free(name);
    }
    fputs("</values>\n", f);
    return fclose(f) ? ERROR_ACCESS_DENIED : ERROR_SUCCESS;
}

static void free_values(Values *vs)
{
    while (vs->n--) { free(vs->v[vs->n].name); free(vs->v[vs->n].type); free(vs->v[vs->n].text); }
    free(vs->v);
}

static Value *find_value(Values *vs, const char *name)
{
    int i;
    for (i = 0; i < vs->n; i++)
        if (!strcasecmp(vs->v[i].name, name)) return &vs->v[i];
    return NULL;
}

/* Sets name to text (already escaped) of the given type, creating the value if missing. */
static LONG put_value(const char *d, const char *name, const char *type, char *text)
{
    Values vs;
    Value *v;
    LONG ret;
    load_values(d, &vs);
    v = find_value(&vs, name);
    if (!v) {
        vs.v = realloc(vs.v, sizeof(Value) * (size_t)(vs.n + 1));
        v = &vs.v[vs.n++];
        v->name = strdup(name);
    } else {
        free(v->type);
        free(v->text);
    }
    v->type = strdup(type);
    v->text = text;
    ret = save_values(d, &vs);
    free_values(&vs);
    return ret;
}

static int int_value(Values *vs, const char *name, int missing)
{
    Value *v = find_value(vs, name);
    return v && !strcmp(v->type, "int") ? (int)strtol(v->text, NULL, 10) : missing;
}

/* ---- the registry functions ---- */

LONG RegCreateKeyEx(intptr_t hKey, const WCHAR *lpSubKey, DWORD Reserved, const WCHAR *lpClass, DWORD dwOptions,
                    DWORD samDesired, void *lpSecurityAttributes, intptr_t *phkResult, DWORD *lpdwDisposition)
{
    char *d = key_dir(hKey, lpSubKey);
    int existed;
    (void)Reserved; (void)lpClass; (void)dwOptions; (void)samDesired; (void)lpSecurityAttributes;
    if (!d) return ERROR_INVALID_HANDLE;
    existed = is_dir(d);
    if (!make_dirs(d)) { free(d); return ERROR_ACCESS_DENIED; }
    if (lpdwDisposition) *lpdwDisposition = existed ? REG_OPENED_EXISTING_KEY : REG_CREATED_NEW_KEY;
    return open_key(d, phkResult);
}

LONG RegOpenKeyEx(intptr_t hKey, const WCHAR *lpSubKey, DWORD ulOptions, DWORD samDesired, intptr_t *phkResult)
{
    char *d = key_dir(hKey, lpSubKey);
    (void)ulOptions; (void)samDesired;
    if (!d) return ERROR_INVALID_HANDLE;
    if (!is_dir(d) && !(is_hklm(hKey) && (!lpSubKey || !*lpSubKey))) { free(d); return ERROR_FILE_NOT_FOUND; }
    return open_key(d, phkResult);
}

LONG RegCloseKey(intptr_t hKey)
{
    if (is_hklm(hKey)) return ERROR_SUCCESS;
    if (hKey <= 0 || hKey >= MAX_KEYS || !open_keys[hKey]) return ERROR_INVALID_HANDLE;
    free(open_keys[hKey]);
    open_keys[hKey] = NULL;
    return ERROR_SUCCESS;
}

LONG RegQueryValueEx(intptr_t hKey, const WCHAR *lpValueName, DWORD *lpReserved, DWORD *lpType, uint8_t *lpData, DWORD *lpcbData)
{
    char *d = key_dir(hKey, NULL), *name, *text;
    Values vs;
    Value *v;
    void *bytes = NULL;
    int32_t dword;
    size_t size = 0;
    LONG ret = ERROR_SUCCESS;
    (void)lpReserved;
    if (!d) return ERROR_INVALID_HANDLE;
    name = utf8_of(lpValueName, (size_t)-1);
    load_values(d, &vs);
    v = find_value(&vs, name);
    if (!v) ret = ERROR_FILE_NOT_FOUND;
    else if (!strcmp(v->type, "int")) {
        dword = (int32_t)strtol(v->text, NULL, 10);
        bytes = &dword;
        size = 4;
        if (lpType) *lpType = REG_DWORD;
    } else if (!strcmp(v->type, "string") || !strcmp(v->type, "expand")) {
        text = xml_unescape(v->text, strlen(v->text));
        bytes = utf16_of(text, &size);
        size *= sizeof(WCHAR);
        free(text);
        if (lpType) *lpType = strcmp(v->type, "string") ? REG_EXPAND_SZ : REG_SZ;
    } else ret = ERROR_INVALID_DATA; /* the stand-in reads strings and DWORDs only */
    if (ret == ERROR_SUCCESS) {
        if (!lpcbData) ret = lpData ? ERROR_INVALID_PARAMETER : ERROR_SUCCESS;
        else if (lpData && *lpcbData < size) ret = ERROR_MORE_DATA;
        else if (lpData) memcpy(lpData, bytes, size);
        if (lpcbData) *lpcbData = (DWORD)size;
    }
    if (bytes != &dword) free(bytes);
    free_values(&vs);
    free(name);
    free(d);
    return ret;
}

LONG RegSetValueEx(intptr_t hKey, const WCHAR *lpValueName, DWORD Reserved, DWORD dwType, const uint8_t *lpData, DWORD cbData)
{
    char *d = key_dir(hKey, NULL), *name, *text, number[16];
    LONG ret;
    int32_t dword;
    (void)Reserved;
    if (!d) return ERROR_INVALID_HANDLE;
    name = utf8_of(lpValueName, (size_t)-1);
    if (dwType == REG_SZ || dwType == REG_EXPAND_SZ) {
        char *s = utf8_of((const WCHAR *)lpData, cbData / sizeof(WCHAR));
        text = xml_escape(s);
        free(s);
        ret = put_value(d, name, dwType == REG_SZ ? "string" : "expand", text);
    } else if (dwType == REG_DWORD && lpData && cbData >= 4) {
        memcpy(&dword, lpData, 4);
        sprintf(number, "%d", dword);
        ret = put_value(d, name, "int", strdup(number));
    } else ret = ERROR_INVALID_PARAMETER; /* the stand-in writes strings and DWORDs only */
    free(name);
    free(d);
    return ret;
}

LONG RegDeleteValue(intptr_t hKey, const WCHAR *lpValueName)
{
    char *d = key_dir(hKey, NULL), *name;
    Values vs;
    Value *v;
    LONG ret = ERROR_FILE_NOT_FOUND;
    if (!d) return ERROR_INVALID_HANDLE;
    name = utf8_of(lpValueName, (size_t)-1);
    load_values(d, &vs);
    v = find_value(&vs, name);
    if (v) {
        free(v->name); free(v->type); free(v->text);
        *v = vs.v[--vs.n];
        ret = save_values(d, &vs);
    }
    free_values(&vs);
    free(name);
    free(d);
    return ret;
}

/* Deletes the key with all its subkeys, as CE does. */
LONG RegDeleteKey(intptr_t hKey, const WCHAR *lpSubKey)
{
    char *d = key_dir(hKey, lpSubKey);
    LONG ret = ERROR_SUCCESS;
    if (!d) return ERROR_INVALID_HANDLE;
    if (!lpSubKey || !*lpSubKey || !is_dir(d)) ret = ERROR_FILE_NOT_FOUND;
    else if (nftw(d, remove_entry, 16, FTW_DEPTH | FTW_PHYS)) ret = ERROR_ACCESS_DENIED;
    free(d);
    return ret;
}

/* lpcchName counts characters; the class is not kept. */
LONG RegEnumKeyEx(intptr_t hKey, DWORD dwIndex, WCHAR *lpName, DWORD *lpcchName, DWORD *lpReserved,
                  WCHAR *lpClass, DWORD *lpcchClass, void *lpftLastWriteTime)
{
    char *d = key_dir(hKey, NULL);
    struct dirent **list;
    WCHAR *w;
    size_t units;
    int n;
    LONG ret = ERROR_SUCCESS;
    (void)lpReserved; (void)lpClass; (void)lpcchClass; (void)lpftLastWriteTime;
    if (!d) return ERROR_INVALID_HANDLE;
    n = subkeys(d, &list);
    if ((int)dwIndex >= n) ret = ERROR_NO_MORE_ITEMS;
    else {
        w = utf16_of(list[dwIndex]->d_name, &units);
        if (!lpName || !lpcchName || *lpcchName < units) ret = ERROR_MORE_DATA;
        else memcpy(lpName, w, units * sizeof(WCHAR));
        if (lpcchName) *lpcchName = (DWORD)(ret ? units : units - 1);
        free(w);
    }
    free_list(list, n);
    free(d);
    return ret;
}

/* Every change is written at once; the flush makes the store durable. */
LONG RegFlushKey(intptr_t hKey)
{
    char *d = key_dir(hKey, NULL);
    if (!d) return ERROR_INVALID_HANDLE;
    free(d);
    sync();
    return ERROR_SUCCESS;
}

/* ---- the device manager ---- */

static const WCHAR ACTIVE[] = { 'D','r','i','v','e','r','s','\\','A','c','t','i','v','e',0 };

/* Loads the driver of HKLM\lpszDevKey: adds HKLM\Drivers\Active\NN with Key, Name and Hnd; returns Hnd. */
intptr_t ActivateDevice(const WCHAR *lpszDevKey, DWORD dwClientInfo)
{
    char *key = key_dir(HKEY_LOCAL_MACHINE, lpszDevKey), *active = key_dir(HKEY_LOCAL_MACHINE, ACTIVE), *d, *prefix;
    char *path = utf8_of(lpszDevKey, (size_t)-1), text[64], number[16];
    Values vs;
    Value *v;
    int n = 0;
    (void)dwClientInfo;
    if (is_dir(key)) {
        load_values(key, &vs);
        v = find_value(&vs, "Prefix");
        prefix = v ? xml_unescape(v->text, strlen(v->text)) : strdup("");
        d = malloc(strlen(active) + 16);
        do sprintf(d, "%s/%02d", active, ++n); while (is_dir(d));
        snprintf(text, sizeof text, "%.40s%d:", prefix, int_value(&vs, "Index", 1));
        sprintf(number, "%d", n);
        Value entries[] = { { "Key", "string", xml_escape(path) }, { "Name", "string", xml_escape(text) }, { "Hnd", "int", number } };
        Values active_values = { entries, 3 };
        if (!make_dirs(d) || save_values(d, &active_values)) n = 0;
        free(entries[0].text);
        free(entries[1].text);
        free(d);
        free(prefix);
        free_values(&vs);
    }
    free(path);
    free(active);
    free(key);
    return n;
}

/* Unloads the driver whose Active key holds Hnd = hDevice. */
int DeactivateDevice(intptr_t hDevice)
{
    char *active = key_dir(HKEY_LOCAL_MACHINE, ACTIVE), *d;
    struct dirent **list;
    Values vs;
    int n = subkeys(active, &list), i, found = 0;
    for (i = 0; i < n && !found; i++) {
        d = child(active, list[i]->d_name);
        load_values(d, &vs);
        found = int_value(&vs, "Hnd", 0) == hDevice && hDevice;
        if (found) nftw(d, remove_entry, 16, FTW_DEPTH | FTW_PHYS);
        free_values(&vs);
        free(d);
    }
    free_list(list, n);
    free(active);
    return found;
}

int KernelIoControl(DWORD dwIoControlCode, void *lpInBuf, DWORD nInBufSize, void *lpOutBuf, DWORD nOutBufSize, DWORD *lpBytesReturned)
{
    (void)lpInBuf; (void)nInBufSize; (void)lpOutBuf; (void)nOutBufSize; (void)lpBytesReturned;
    if (dwIoControlCode != IOCTL_HAL_REBOOT) return 0;
    fprintf(stderr, "coredll stand-in: IOCTL_HAL_REBOOT, the device would restart now\n");
    return 1;
}
