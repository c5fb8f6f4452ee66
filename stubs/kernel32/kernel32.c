/*
 * Stand-in for the two Windows kernel32 functions that the INI classes declare and that the jobs
 * call: GetPrivateProfileStringW and WritePrivateProfileStringW. Mono binds `Declare ... Lib
 * "kernel32"` to libkernel32.so beside the exe; kernel32.targets builds it there, on non-Windows
 * only. Mono hands every string over as a UTF-8 char* and rebuilds the managed strings from these
 * buffers after the call, so names are read as UTF-8 and the value is written into the buffer as
 * UTF-8. The files themselves keep their encoding: UTF-16LE with BOM, or UTF-8 (with or without
 * BOM); lines are written back with CRLF.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int n; int utf16, bom8; } Ini;

static char *from16(const unsigned char *b, size_t len) {
    char *o = malloc(len * 2 + 1), *p = o;
    for (size_t i = 0; i + 1 < len; i += 2) {
        unsigned c = b[i] | b[i + 1] << 8;
        if (c >= 0xD800 && c < 0xDC00 && i + 3 < len) {
            unsigned d = b[i + 2] | b[i + 3] << 8;
            if (d >= 0xDC00 && d < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (d - 0xDC00); i += 2; }
        }
        if (c < 0x80) *p++ = c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 63); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | (c >> 6 & 63); *p++ = 0x80 | (c & 63); }
        else { *p++ = 0xF0 | c >> 18; *p++ = 0x80 | (c >> 12 & 63); *p++ = 0x80 | (c >> 6 & 63); *p++ = 0x80 | (c & 63); }
    }
    *p = 0;
    return o;
}

static void unit(FILE *f, unsigned c) { fputc(c & 0xFF, f); fputc(c >> 8, f); }

static void put16(FILE *f, const unsigned char *s) {
    while (*s) {
        unsigned c = *s; int n = 1, k;
        if (c >= 0xF0) { c &= 7; n = 4; } else if (c >= 0xE0) { c &= 15; n = 3; } else if (c >= 0xC0) { c &= 31; n = 2; }
        for (k = 1; k < n && s[k]; k++) c = c << 6 | (s[k] & 63);
        s += k;
        if (c >= 0x10000) {
            c -= 0x10000;
            unit(f, 0xD800 + (c >> 10));
            c = 0xDC00 + (c & 0x3FF);
        }
        unit(f, c);
    }
}

static char *unix_path(const char *p) {
    char *s = strdup(p);
    for (char *c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

/* Reads the file into lines of UTF-8 text; a missing file gives no lines and returns 0. */
static int load(const char *file, Ini *ini) {
    memset(ini, 0, sizeof *ini);
    char *path = unix_path(file);
    FILE *f = fopen(path, "rb");
    free(path);
    if (!f) return 0;
    fseek(f, 0, SEEK_END); long len = ftell(f); fseek(f, 0, SEEK_SET);
    unsigned char *b = malloc(len + 1);
    len = fread(b, 1, len, f); b[len] = 0;
    fclose(f);
    char *text;
    if (len >= 2 && b[0] == 0xFF && b[1] == 0xFE) { ini->utf16 = 1; text = from16(b + 2, len - 2); }
    else if (len >= 3 && b[0] == 0xEF && b[1] == 0xBB && b[2] == 0xBF) { ini->bom8 = 1; text = strdup((char *)b + 3); }
    else text = strdup((char *)b);
    free(b);
    ini->line = malloc(sizeof(char *) * (strlen(text) + 2));
    for (char *l = text; *l; ) {
        char *e = strchr(l, '\n');
        if (e) *e = 0;
        size_t m = strlen(l);
        if (m && l[m - 1] == '\r') l[m - 1] = 0;
        ini->line[ini->n++] = strdup(l);
        if (!e) break;
        l = e + 1;
    }
    free(text);
    return 1;
}

static void unload(Ini *ini) {
    for (int i = 0; i < ini->n; i++) free(ini->line[i]);
    free(ini->line);
}

/* Copies s without its leading and trailing blanks into a new string. */
static char *trimmed(const char *s, size_t len) {
    while (len && (*s == ' ' || *s == '\t')) { s++; len--; }
    while (len && (s[len - 1] == ' ' || s[len - 1] == '\t')) len--;
    char *r = malloc(len + 1);
    memcpy(r, s, len); r[len] = 0;
    return r;
}

static int same(const char *a, size_t len, const char *name) {
    char *x = trimmed(a, len), *y = trimmed(name, strlen(name));
    int r = strcasecmp(x, y) == 0;
    free(x); free(y);
    return r;
}

/* Finds the key's line in the section; *sec is the section's header line (-1: none) and *last
   its last line that is not blank. */
static int find(Ini *ini, const char *app, const char *key, int *sec, int *last) {
    int in = 0;
    *sec = *last = -1;
    for (int i = 0; i < ini->n; i++) {
        char *l = ini->line[i] + strspn(ini->line[i], " \t");
        char *e = strchr(l, ']');
        if (*l == '[' && e) {
            if (in) break;
            in = same(l + 1, e - l - 1, app);
            if (in) *sec = *last = i;
            continue;
        }
        if (!in) continue;
        if (*l) *last = i;
        e = strchr(l, '=');
        if (*l != ';' && e && same(l, e - l, key)) return i;
    }
    return -1;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def, char *buf, int size, const char *file) {
    Ini ini; int sec, last;
    char *value = strdup(def ? def : "");
    if (app && key && file && load(file, &ini)) {
        int i = find(&ini, app, key, &sec, &last);
        if (i >= 0) {
            char *e = strchr(ini.line[i], '=') + 1;
            free(value);
            value = trimmed(e, strlen(e));
            size_t m = strlen(value);
            if (m >= 2 && (value[0] == '"' || value[0] == '\'') && value[m - 1] == value[0]) {
                memmove(value, value + 1, m - 2); value[m - 2] = 0;
            }
        }
        unload(&ini);
    }
    int bytes = 0, chars = 0;
    if (size > 0) {
        bytes = strlen(value);
        if (bytes > size - 1) {
            bytes = size - 1;
            while (bytes && (value[bytes] & 0xC0) == 0x80) bytes--;
        }
        memcpy(buf, value, bytes); buf[bytes] = 0;
        for (int i = 0; i < bytes; i++) if ((buf[i] & 0xC0) != 0x80) chars++;
    }
    free(value);
    return chars;
}

int WritePrivateProfileStringW(const char *app, const char *key, const char *value, const char *file) {
    Ini ini; int sec, last;
    if (!app || !key || !value || !file) return 0;
    load(file, &ini);
    ini.line = realloc(ini.line, sizeof(char *) * (ini.n + 2));
    char *entry = malloc(strlen(key) + strlen(value) + 2);
    sprintf(entry, "%s=%s", key, value);
    int i = find(&ini, app, key, &sec, &last);
    if (i >= 0) { free(ini.line[i]); ini.line[i] = entry; }
    else {
        if (sec < 0) {
            char *head = malloc(strlen(app) + 3);
            sprintf(head, "[%s]", app);
            ini.line[ini.n++] = head;
            last = ini.n - 1;
        }
        memmove(ini.line + last + 2, ini.line + last + 1, sizeof(char *) * (ini.n - last - 1));
        ini.line[last + 1] = entry;
        ini.n++;
    }
    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (f) {
        if (ini.utf16) fputs("\xFF\xFE", f);
        if (ini.bom8) fputs("\xEF\xBB\xBF", f);
        for (i = 0; i < ini.n; i++) {
            if (ini.utf16) { put16(f, (unsigned char *)ini.line[i]); put16(f, (unsigned char *)"\r\n"); }
            else fprintf(f, "%s\r\n", ini.line[i]);
        }
        fclose(f);
    }
    unload(&ini);
    return f != NULL;
}
