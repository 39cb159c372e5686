/* Stand-in for the kernel32.dll INI functions the program imports (see README), on real INI files
   as Windows reads them: section and key names compare case-insensitively, a missing key gives the
   default, and a write creates the file, the section and the key; a NULL value removes the key. */
#include <ctype.h>
#include <strings.h>
#include "utf16.h"

static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) e--;
    *e = 0;
    return s;
}

/* Whether the trimmed line is the header of section sApp. */
static int is_section(char *sLine, const char *sApp)
{
    char *e = strchr(sLine, ']');
    if (*sLine != '[' || !e) return 0;
    *e = 0;
    int bIs = strcasecmp(trim(sLine + 1), sApp) == 0;
    *e = ']';
    return bIs;
}

/* The value of key sKey when the trimmed line holds it, else NULL. */
static char *key_value(char *sLine, const char *sKey)
{
    char *e = strchr(sLine, '=');
    if (!e) return NULL;
    *e = 0;
    int bIs = strcasecmp(trim(sLine), sKey) == 0;
    *e = '=';
    return bIs ? trim(e + 1) : NULL;
}

/* A new copy of the value of the key, or NULL when the file, section or key is missing. */
static char *ini_get(const uint16_t *lpAppName, const uint16_t *lpKeyName, const uint16_t *lpFileName)
{
    char *sApp = u16_to_utf8(lpAppName), *sKey = u16_to_utf8(lpKeyName), *sPath = u16_to_path(lpFileName);
    char *sText = sPath ? read_text(sPath) : NULL, *sValue = NULL, *p = sText, *sLine;
    int bInSection = 0;
    while (sApp && sKey && p && !sValue && (sLine = next_line(&p))) {
        sLine = trim(sLine);
        if (*sLine == '[') {
            bInSection = is_section(sLine, sApp);
        } else if (bInSection && (sValue = key_value(sLine, sKey))) {
            sValue = strdup(sValue);
        }
    }
    free(sApp), free(sKey), free(sPath), free(sText);
    return sValue;
}

int GetPrivateProfileInt(const uint16_t *lpAppName, const uint16_t *lpKeyName, int nDefault, const uint16_t *lpFileName)
{
    char *sValue = ini_get(lpAppName, lpKeyName, lpFileName);
    if (!sValue) return nDefault;
    int nValue = (int)strtol(sValue, NULL, 10);
    free(sValue);
    return nValue;
}

/* Copies at most nSize - 1 characters and returns how many it copied. */
int GetPrivateProfileString(const uint16_t *lpAppName, const uint16_t *lpKeyName, const uint16_t *lpDefault,
                            uint16_t *lpReturnedString, int nSize, const uint16_t *lpFileName)
{
    if (nSize <= 0) return 0;
    char *sValue = ini_get(lpAppName, lpKeyName, lpFileName);
    uint16_t *sFound = sValue ? utf8_to_u16(sValue) : NULL;
    const uint16_t *sResult = sFound ? sFound : lpDefault;
    size_t n = sResult ? u16len(sResult) : 0;
    if (n > (size_t)nSize - 1) n = nSize - 1;
    memcpy(lpReturnedString, sResult, n * sizeof *lpReturnedString);
    lpReturnedString[n] = 0;
    free(sValue), free(sFound);
    return (int)n;
}

/* Rewrites the file with the key set in its section (after the section's last line), or removed
   when lpString is NULL. */
int WritePrivateProfileString(const uint16_t *lpAppName, const uint16_t *lpKeyName, const uint16_t *lpString, const uint16_t *lpFileName)
{
    char *sApp = u16_to_utf8(lpAppName), *sKey = u16_to_utf8(lpKeyName), *sValue = u16_to_utf8(lpString);
    char *sPath = u16_to_path(lpFileName), *sText = read_text(sPath), *p = sText, *sLine, *sOut = NULL;
    size_t nOut = 0;
    FILE *out = open_memstream(&sOut, &nOut);
    int bInSection = 0, bSectionSeen = 0, bDone = 0, nBlank = 0;
    while (p && (sLine = next_line(&p))) {
        char *sTrim = trim(sLine);
        if (*sTrim == '[') {
            if (bInSection && !bDone && sValue) bDone = fprintf(out, "%s=%s\n", sKey, sValue) > 0;
            for (; nBlank; nBlank--) fputc('\n', out);
            bInSection = is_section(sTrim, sApp);
            bSectionSeen |= bInSection;
            fprintf(out, "%s\n", sTrim);
        } else if (bInSection && !*sTrim) {
            nBlank++;
        } else {
            for (; nBlank; nBlank--) fputc('\n', out);
            if (bInSection && !bDone && key_value(sTrim, sKey)) {
                bDone = 1;
                if (sValue) fprintf(out, "%s=%s\n", sKey, sValue);
            } else {
                fprintf(out, "%s\n", sTrim);
            }
        }
    }
    if (bInSection && !bDone && sValue) fprintf(out, "%s=%s\n", sKey, sValue);
    for (; nBlank; nBlank--) fputc('\n', out);
    if (!bSectionSeen && sValue) fprintf(out, "[%s]\n%s=%s\n", sApp, sKey, sValue);
    fclose(out);
    FILE *f = fopen(sPath, "wb");
    int bOk = f && fwrite(sOut, 1, nOut, f) == nOut;
    if (f) bOk &= fclose(f) == 0;
    free(sApp), free(sKey), free(sValue), free(sPath), free(sText), free(sOut);
    return bOk;
}
