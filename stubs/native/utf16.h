/* Shared by the native stand-ins: the program's CharSet.Unicode imports pass UTF-16 strings, and
   the files they read are UTF-8. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static size_t u16len(const uint16_t *s)
{
    size_t n = 0;
    while (s[n]) n++;
    return n;
}

/* A new UTF-8 copy of a UTF-16 string; NULL stays NULL. */
static char *u16_to_utf8(const uint16_t *s)
{
    if (!s) return NULL;
    size_t n = u16len(s);
    char *o = malloc(n * 3 + 1), *q = o;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) {
            *q++ = c;
        } else if (c < 0x800) {
            *q++ = 0xC0 | c >> 6;
            *q++ = 0x80 | (c & 0x3F);
        } else if (c < 0x10000) {
            *q++ = 0xE0 | c >> 12;
            *q++ = 0x80 | (c >> 6 & 0x3F);
            *q++ = 0x80 | (c & 0x3F);
        } else {
            *q++ = 0xF0 | c >> 18;
            *q++ = 0x80 | (c >> 12 & 0x3F);
            *q++ = 0x80 | (c >> 6 & 0x3F);
            *q++ = 0x80 | (c & 0x3F);
        }
    }
    *q = 0;
    return o;
}

/* A new UTF-16 copy of a UTF-8 string. */
static uint16_t *utf8_to_u16(const char *s)
{
    const unsigned char *p = (const unsigned char *)s;
    uint16_t *o = malloc((strlen(s) + 1) * sizeof *o), *q = o;
    while (*p) {
        uint32_t c = *p++;
        int nExtra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (nExtra) c &= 0x3F >> nExtra;
        while (nExtra-- > 0 && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (c >= 0x10000) {
            c -= 0x10000;
            *q++ = 0xD800 | c >> 10;
            *q++ = 0xDC00 | (c & 0x3FF);
        } else {
            *q++ = c;
        }
    }
    *q = 0;
    return o;
}

/* A Windows path as a Linux one: "\" becomes "/". */
static char *u16_to_path(const uint16_t *s)
{
    char *o = u16_to_utf8(s);
    for (char *p = o; p && *p; p++)
        if (*p == '\\') *p = '/';
    return o;
}

/* The whole file as a string, without a UTF-8 byte order mark; NULL when it cannot be read. */
static char *read_text(const char *sPath)
{
    FILE *f = fopen(sPath, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *o = malloc(n + 1);
    n = (long)fread(o, 1, n, f);
    fclose(f);
    o[n] = 0;
    if (n >= 3 && memcmp(o, "\xEF\xBB\xBF", 3) == 0) memmove(o, o + 3, n - 2);
    return o;
}

/* The next line of *pText, cut at its end ("\n" or "\r\n"); NULL after the last. */
static char *next_line(char **pText)
{
    char *sLine = *pText;
    if (!*sLine) return NULL;
    char *e = strchr(sLine, '\n');
    if (e) {
        *e = 0;
        *pText = e + 1;
    } else {
        *pText = sLine + strlen(sLine);
    }
    size_t n = strlen(sLine);
    if (n && sLine[n - 1] == '\r') sLine[n - 1] = 0;
    return sLine;
}
