/* Shared helpers of the native stand-ins: settings files beside the library, and the UTF-16
   strings the phone's OS takes (CharSet.Unicode arrives as uint16_t*). */
#ifndef STUBCOMMON_H
#define STUBCOMMON_H
#ifndef _GNU_SOURCE
#define _GNU_SOURCE
#endif
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Folder of this library, where the build puts the settings files. */
static inline const char *stub_dir(void)
{
    static char dir[4096];
    Dl_info di;
    if (!dir[0] && dladdr((void *)stub_dir, &di) && di.dli_fname) {
        snprintf(dir, sizeof dir, "%s", di.dli_fname);
        char *s = strrchr(dir, '/');
        if (s) *s = 0; else strcpy(dir, ".");
    }
    return dir;
}

/* Value of "key=value" in the settings file beside the library (';' starts a comment line);
   NULL when the file or key is missing. */
static inline char *stub_setting(const char *file, const char *key, char *out, size_t n)
{
    char path[4200], line[1024], *r = NULL;
    size_t k = strlen(key);
    snprintf(path, sizeof path, "%s/%s", stub_dir(), file);
    FILE *f = fopen(path, "r");
    if (!f) return NULL;
    while (!r && fgets(line, sizeof line, f))
        if (!strncmp(line, key, k) && line[k] == '=') {
            line[strcspn(line, "\r\n")] = 0;
            snprintf(out, n, "%s", line + k + 1);
            r = out;
        }
    fclose(f);
    return r;
}

/* UTF-16 to UTF-8; with path set, the phone's '\' separators become '/'. */
static inline char *stub_utf8(const uint16_t *w, char *out, size_t n, int path)
{
    size_t o = 0;
    for (; w && *w && o + 4 < n; w++) {
        unsigned c = *w == '\\' && path ? '/' : *w;
        if (c < 0x80) out[o++] = c;
        else if (c < 0x800) { out[o++] = 0xC0 | c >> 6; out[o++] = 0x80 | (c & 0x3F); }
        else { out[o++] = 0xE0 | c >> 12; out[o++] = 0x80 | (c >> 6 & 0x3F); out[o++] = 0x80 | (c & 0x3F); }
    }
    out[o] = 0;
    return out;
}

/* UTF-8 to UTF-16 in a buffer of n units; returns the units written, without the ending 0. */
static inline size_t stub_utf16(const char *s, uint16_t *out, size_t n)
{
    size_t i = 0;
    for (; *s && i + 1 < n; i++) {
        unsigned c = (unsigned char)*s++;
        if (c >= 0xE0 && s[0] && s[1]) { c = (c & 0x0F) << 12 | (s[0] & 0x3F) << 6 | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0 && s[0]) c = (c & 0x1F) << 6 | (*s++ & 0x3F);
        out[i] = c;
    }
    if (n) out[i] = 0;
    return i;
}
#endif
