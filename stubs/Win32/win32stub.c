/* Stand-in for the Windows kernel32/user32 entry points that the suite P/Invokes (Mono on Linux has
 * neither). The INI profile calls do the real work on the file with Windows' rules: section and key
 * names compare case-insensitively, values are trimmed and lose enclosing quotes, a missing value gives
 * the default, the result is copied into the caller's buffer and its length returned; a NULL section or
 * key lists the names. The file is kept as UTF-8: the ...A entry points pass Mono's UTF-8 strings
 * through, the ...W ones convert UTF-16; the plain names (declared with either CharSet) and the ...W
 * ones tell the two apart by the file name. There are no Windows here, so the window calls are plain: nothing is found,
 * nothing is sent. Built by Win32.targets; mapped by the <dllmap> config that it writes. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

typedef uint16_t wchar16;

/* ---------- UTF-16 <-> UTF-8 ---------- */

static char *utf16_to_utf8(const wchar16 *s)
{
    if (!s) return NULL;
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 4 + 1), *o = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = 0xC0 | (c >> 6); *o++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *o++ = 0xE0 | (c >> 12); *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
        else { *o++ = 0xF0 | (c >> 18); *o++ = 0x80 | ((c >> 12) & 0x3F); *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
    }
    *o = 0;
    return out;
}

/* Converts len bytes of UTF-8 (zeros included, for name lists) into out (room for cap units); returns units written. */
static size_t utf8_to_utf16(const char *s, size_t len, wchar16 *out, size_t cap)
{
    size_t o = 0;
    const unsigned char *p = (const unsigned char *)s, *end = p + len;
    while (p < end) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= (0x3F >> more);
        while (more-- > 0 && p < end) c = (c << 6) | (*p++ & 0x3F);
        if (c >= 0x10000) {
            if (o + 2 > cap) break;
            c -= 0x10000;
            out[o++] = 0xD800 + (c >> 10);
            out[o++] = 0xDC00 + (c & 0x3FF);
        } else {
            if (o + 1 > cap) break;
            out[o++] = (wchar16)c;
        }
    }
    return o;
}

/* ---------- the INI file in memory ---------- */

typedef struct { char **lines; size_t count, cap; } Ini;

static void ini_add(Ini *ini, size_t at, const char *line)
{
    if (ini->count == ini->cap) {
        ini->cap = ini->cap ? ini->cap * 2 : 32;
        ini->lines = realloc(ini->lines, ini->cap * sizeof(char *));
    }
    memmove(ini->lines + at + 1, ini->lines + at, (ini->count - at) * sizeof(char *));
    ini->lines[at] = strdup(line);
    ini->count++;
}

static void ini_remove(Ini *ini, size_t at)
{
    free(ini->lines[at]);
    memmove(ini->lines + at, ini->lines + at + 1, (ini->count - at - 1) * sizeof(char *));
    ini->count--;
}

static void ini_free(Ini *ini)
{
    for (size_t i = 0; i < ini->count; i++) free(ini->lines[i]);
    free(ini->lines);
}

/* Windows paths keep working: backslashes become slashes. */
static char *unix_path(const char *path)
{
    char *p = strdup(path);
    for (char *c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

static int ini_load(Ini *ini, const char *path)
{
    memset(ini, 0, sizeof *ini);
    char *p = unix_path(path);
    FILE *f = fopen(p, "rb");
    free(p);
    if (!f) return 0;
    char buf[8192];
    int first = 1;
    while (fgets(buf, sizeof buf, f)) {
        size_t n = strlen(buf);
        while (n && (buf[n - 1] == '\n' || buf[n - 1] == '\r')) buf[--n] = 0;
        char *line = buf;
        if (first && (unsigned char)buf[0] == 0xEF && (unsigned char)buf[1] == 0xBB && (unsigned char)buf[2] == 0xBF) line += 3;
        first = 0;
        ini_add(ini, ini->count, line);
    }
    fclose(f);
    return 1;
}

static int ini_save(Ini *ini, const char *path)
{
    char *p = unix_path(path);
    FILE *f = fopen(p, "wb");
    free(p);
    if (!f) return 0;
    for (size_t i = 0; i < ini->count; i++) fprintf(f, "%s\r\n", ini->lines[i]);
    return fclose(f) == 0;
}

/* Copies the trimmed text [b, e) into a new string. */
static char *trimmed(const char *b, const char *e)
{
    while (b < e && isspace((unsigned char)*b)) b++;
    while (e > b && isspace((unsigned char)e[-1])) e--;
    char *s = malloc(e - b + 1);
    memcpy(s, b, e - b);
    s[e - b] = 0;
    return s;
}

/* A section header's name, or NULL when the line is not one. */
static char *section_name(const char *line)
{
    while (isspace((unsigned char)*line)) line++;
    if (*line != '[') return NULL;
    const char *end = strchr(line, ']');
    if (!end) return NULL;
    return trimmed(line + 1, end);
}

/* A key line's name (left of '='), or NULL for comments, blanks and lines without '='. */
static char *key_name(const char *line)
{
    const char *b = line;
    while (isspace((unsigned char)*b)) b++;
    if (*b == ';' || *b == 0 || *b == '[') return NULL;
    const char *eq = strchr(b, '=');
    if (!eq) return NULL;
    return trimmed(b, eq);
}

/* Index of the section's header line, or -1. */
static long find_section(Ini *ini, const char *section)
{
    for (size_t i = 0; i < ini->count; i++) {
        char *name = section_name(ini->lines[i]);
        int hit = name && strcasecmp(name, section) == 0;
        free(name);
        if (hit) return (long)i;
    }
    return -1;
}

/* End (exclusive) of the section whose header is at index head. */
static size_t section_end(Ini *ini, long head)
{
    size_t i = head + 1;
    while (i < ini->count) {
        char *name = section_name(ini->lines[i]);
        free(name);
        if (name) break;
        i++;
    }
    return i;
}

static long find_key(Ini *ini, long head, const char *key)
{
    size_t end = section_end(ini, head);
    for (size_t i = head + 1; i < end; i++) {
        char *name = key_name(ini->lines[i]);
        int hit = name && strcasecmp(name, key) == 0;
        free(name);
        if (hit) return (long)i;
    }
    return -1;
}

/* Puts a zero-separated name list of len units (ending in its extra zero) of unit bytes each into a
 * buffer of size units: as Windows does, a list that does not fit is cut, ends in two zeros, and
 * size - 2 is returned; else the length without the last zero. */
static size_t copy_list(const void *list, size_t len, void *buf, size_t size, size_t unit)
{
    if (size == 0) return 0;
    if (len <= size) { memcpy(buf, list, len * unit); return len - 1; }
    if (size < 2) { memset(buf, 0, unit); return 0; }
    memcpy(buf, list, (size - 2) * unit);
    memset((char *)buf + (size - 2) * unit, 0, 2 * unit);
    return size - 2;
}

/* The work of GetPrivateProfileString on UTF-8 text. The result (value, or a zero-separated name list)
 * goes into a new string *out of *outlen bytes (list ends with its extra zero); returns 1 for a list. */
static int profile_get(const char *section, const char *key, const char *def, const char *file, char **out, size_t *outlen)
{
    Ini ini;
    ini_load(&ini, file);
    size_t cap = 64, len = 0;
    char *list = malloc(cap);
    int islist = !section || !key;
    if (islist) {
        long head = section ? find_section(&ini, section) : -1;
        size_t from = section ? (head < 0 ? ini.count : (size_t)head + 1) : 0;
        size_t to = section ? (head < 0 ? ini.count : section_end(&ini, head)) : ini.count;
        for (size_t i = from; i < to; i++) {
            char *name = section ? key_name(ini.lines[i]) : section_name(ini.lines[i]);
            if (!name) continue;
            size_t n = strlen(name) + 1;
            while (len + n + 1 > cap) list = realloc(list, cap *= 2);
            memcpy(list + len, name, n);
            len += n;
            free(name);
        }
        list[len++] = 0;
        *out = list; *outlen = len;
    } else {
        free(list);
        long head = find_section(&ini, section);
        long at = head < 0 ? -1 : find_key(&ini, head, key);
        char *value;
        if (at >= 0) {
            const char *line = ini.lines[at];
            value = trimmed(strchr(line, '=') + 1, line + strlen(line));
            size_t n = strlen(value);
            if (n >= 2 && (value[0] == '"' || value[0] == '\'') && value[n - 1] == value[0]) {
                memmove(value, value + 1, n - 2);
                value[n - 2] = 0;
            }
        } else {
            value = trimmed(def ? def : "", def ? def + strlen(def) : "");
        }
        *out = value; *outlen = strlen(value);
    }
    ini_free(&ini);
    return islist;
}

/* The work of WritePrivateProfileString on UTF-8 text: NULL key deletes the section, NULL value the key. */
static int profile_write(const char *section, const char *key, const char *value, const char *file)
{
    if (!section || !file) return 0;
    Ini ini;
    ini_load(&ini, file);
    long head = find_section(&ini, section);
    if (!key) {
        if (head >= 0) {
            size_t end = section_end(&ini, head);
            for (size_t i = end; i > (size_t)head; i--) ini_remove(&ini, head);
        }
    } else if (!value) {
        long at = head < 0 ? -1 : find_key(&ini, head, key);
        if (at >= 0) ini_remove(&ini, at);
    } else {
        char *line = malloc(strlen(key) + strlen(value) + 2);
        sprintf(line, "%s=%s", key, value);
        if (head < 0) {
            char *hdr = malloc(strlen(section) + 3);
            sprintf(hdr, "[%s]", section);
            ini_add(&ini, ini.count, hdr);
            ini_add(&ini, ini.count, line);
            free(hdr);
        } else {
            long at = find_key(&ini, head, key);
            if (at >= 0) {
                free(ini.lines[at]);
                ini.lines[at] = strdup(line);
            } else {
                /* after the section's last non-blank line */
                size_t end = section_end(&ini, head);
                while (end > (size_t)head + 1 && ini.lines[end - 1][strspn(ini.lines[end - 1], " \t")] == 0) end--;
                ini_add(&ini, end, line);
            }
        }
        free(line);
    }
    int ok = ini_save(&ini, file);
    ini_free(&ini);
    return ok;
}

/* ---------- kernel32: ANSI (UTF-8 under Mono) ---------- */

/* Mono turns the UTF-8 buffer back into a .NET string, so the length returned counts its UTF-16 units. */
static uint32_t units(const char *s, size_t bytes)
{
    uint32_t n = 0;
    for (size_t i = 0; i < bytes; i++) {
        unsigned char c = s[i];
        if ((c & 0xC0) != 0x80) n += c >= 0xF0 ? 2 : 1;
    }
    return n;
}

uint32_t GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buf, uint32_t size, const char *file)
{
    char *res;
    size_t len, n;
    if (!buf || !size) return 0;
    if (profile_get(section, key, def, file, &res, &len)) {
        n = copy_list(res, len, buf, size, 1);
    } else {
        n = len < size ? len : size - 1;
        while (n < len && n && ((unsigned char)res[n] & 0xC0) == 0x80) n--; /* cut on a character bound */
        memcpy(buf, res, n);
        buf[n] = 0;
    }
    free(res);
    return units(buf, n);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    return profile_write(section, key, value, file);
}

/* ---------- kernel32: wide (UTF-16) ---------- */

/* Tells UTF-16 from UTF-8 by the file name (a path's first character is ASCII). Mono hands Visual Basic's
 * "Declare Unicode" strings (VBByRefStr) over as UTF-8 even to the ...W entry points, so those check too. */
static int is_utf16(const void *file)
{
    const unsigned char *p = file;
    return p && p[0] && !p[1];
}

uint32_t GetPrivateProfileStringW(const wchar16 *section, const wchar16 *key, const wchar16 *def, wchar16 *buf, uint32_t size, const wchar16 *file)
{
    if (!is_utf16(file)) return GetPrivateProfileStringA((const char *)section, (const char *)key, (const char *)def, (char *)buf, size, (const char *)file);
    if (!buf || !size) return 0;
    char *s = utf16_to_utf8(section), *k = utf16_to_utf8(key), *d = utf16_to_utf8(def), *f = utf16_to_utf8(file);
    char *res;
    size_t len, n;
    int islist = profile_get(s, k, d, f, &res, &len);
    wchar16 *wide = malloc((len + 1) * sizeof(wchar16));
    size_t wlen = utf8_to_utf16(res, len, wide, len + 1);
    if (islist) {
        n = copy_list(wide, wlen, buf, size, sizeof(wchar16));
    } else {
        n = wlen < size ? wlen : size - 1;
        memcpy(buf, wide, n * sizeof(wchar16));
        buf[n] = 0;
    }
    free(wide); free(res); free(s); free(k); free(d); free(f);
    return (uint32_t)n;
}

int WritePrivateProfileStringW(const wchar16 *section, const wchar16 *key, const wchar16 *value, const wchar16 *file)
{
    if (!is_utf16(file)) return WritePrivateProfileStringA((const char *)section, (const char *)key, (const char *)value, (const char *)file);
    char *s = utf16_to_utf8(section), *k = utf16_to_utf8(key), *v = utf16_to_utf8(value), *f = utf16_to_utf8(file);
    int ok = profile_write(s, k, v, f);
    free(s); free(k); free(v); free(f);
    return ok;
}

/* ---------- kernel32: plain names, declared with CharSet Ansi by some callers and Unicode by others ---------- */


uint32_t GetPrivateProfileString(const void *section, const void *key, const void *def, void *buf, uint32_t size, const void *file)
{
    return GetPrivateProfileStringW(section, key, def, buf, size, file);
}

int WritePrivateProfileString(const void *section, const void *key, const void *value, const void *file)
{
    return WritePrivateProfileStringW(section, key, value, file);
}

/* ---------- user32: no windows here ---------- */

void *FindWindowEx(void *parent, void *after, const void *cls, const void *title) { return NULL; }
void *FindWindowExA(void *parent, void *after, const char *cls, const char *title) { return NULL; }
void *FindWindowExW(void *parent, void *after, const wchar16 *cls, const wchar16 *title) { return NULL; }
int SetWindowText(void *hwnd, const void *text) { return 0; }
int SetWindowTextA(void *hwnd, const char *text) { return 0; }
int SetWindowTextW(void *hwnd, const wchar16 *text) { return 0; }
intptr_t SendMessage(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
intptr_t SendMessageA(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
intptr_t SendMessageW(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
int PostMessage(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
int PostMessageA(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
int PostMessageW(void *hwnd, uint32_t msg, intptr_t wparam, intptr_t lparam) { return 0; }
