/*
 * Stand-in for kernel32 on machines other than Windows: the two INI calls that modIni declares,
 * GetPrivateProfileStringA and WritePrivateProfileStringA, working on the file named.
 * src/App.config maps "kernel32" to this library with os="!windows"; Windows keeps its own.
 * VB passes Integer as 32 bits and Long as 64 bits.
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Whole file as text, or NULL when it cannot be read. */
static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *s = malloc(n + 1);
    n = (long)fread(s, 1, n, f);
    s[n] = 0;
    fclose(f);
    return s;
}

static const char *skip_blank(const char *p, const char *end)
{
    while (p < end && (*p == ' ' || *p == '\t')) p++;
    return p;
}

/* Does [p, end) hold name, ignoring case and blanks around it? */
static int same_name(const char *p, const char *end, const char *name)
{
    p = skip_blank(p, end);
    while (end > p && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r')) end--;
    size_t n = strlen(name);
    return (size_t)(end - p) == n && strncasecmp(p, name, n) == 0;
}

/*
 * Finds the key in the section. On return *sec_end is where the section's last line ends (NULL
 * when the section is missing); the result is the start of the key's line, or NULL, with *value
 * and *value_end around its value.
 */
static const char *find_key(const char *text, const char *section, const char *key,
                            const char **sec_end, const char **value, const char **value_end)
{
    int in_section = 0;
    *sec_end = NULL;
    for (const char *line = text; *line; ) {
        const char *eol = strchr(line, '\n');
        const char *next = eol ? eol + 1 : line + strlen(line);
        const char *end = eol ? eol : next;
        const char *p = skip_blank(line, end);
        if (p < end && *p == '[') {
            const char *close = memchr(p, ']', end - p);
            in_section = close && same_name(p + 1, close, section);
            if (in_section) *sec_end = next;
        } else if (in_section) {
            const char *eq = memchr(p, '=', end - p);
            if (p < end && *p != '\r') *sec_end = next;
            if (eq && same_name(p, eq, key)) {
                *value = skip_blank(eq + 1, end);
                *value_end = end;
                while (*value_end > *value && isspace((unsigned char)(*value_end)[-1])) (*value_end)--;
                return line;
            }
        }
        line = next;
    }
    return NULL;
}

int64_t GetPrivateProfileStringA(const char *lpApplicationName, const char *lpKeyName,
                                 const char *lpDefault, char *lpReturnedString, int32_t nSize,
                                 const char *lpFileName)
{
    if (nSize <= 0) return 0;
    char *text = read_file(lpFileName);
    const char *sec_end, *value = NULL, *value_end = NULL;
    if (!text || !find_key(text, lpApplicationName, lpKeyName, &sec_end, &value, &value_end)) {
        value = lpDefault ? lpDefault : "";
        value_end = value + strlen(value);
    }
    size_t n = value_end - value;
    if (n > (size_t)nSize - 1) n = nSize - 1;
    memcpy(lpReturnedString, value, n);
    lpReturnedString[n] = 0;
    free(text);
    return (int64_t)n;
}

int64_t WritePrivateProfileStringA(const char *lpApplicationName, const char *lpKeyName,
                                   const char *lpString, const char *lpFileName)
{
    char *text = read_file(lpFileName);
    if (!text) text = calloc(1, 1);
    const char *sec_end, *value, *value_end;
    const char *line = find_key(text, lpApplicationName, lpKeyName, &sec_end, &value, &value_end);
    const char *cut, *resume;
    char *insert;
    size_t room = strlen(lpApplicationName) + strlen(lpKeyName) + strlen(lpString) + 16;
    insert = malloc(room);
    if (line) {
        /* replaces the key's line, keeping its own line end */
        cut = line;
        for (resume = value_end; *resume == ' ' || *resume == '\t'; resume++) {}
        snprintf(insert, room, "%s=%s", lpKeyName, lpString);
    } else if (sec_end) {
        /* adds the key after the section's last line */
        cut = resume = sec_end;
        snprintf(insert, room, "%s%s=%s\r\n", sec_end[-1] == '\n' ? "" : "\r\n", lpKeyName, lpString);
    } else {
        /* adds the section at the end of the file */
        size_t len = strlen(text);
        cut = resume = text + len;
        snprintf(insert, room, "%s[%s]\r\n%s=%s\r\n", len && text[len - 1] != '\n' ? "\r\n" : "",
                 lpApplicationName, lpKeyName, lpString);
    }
    FILE *f = fopen(lpFileName, "wb");
    int ok = f != NULL;
    if (f) {
        fwrite(text, 1, cut - text, f);
        fputs(insert, f);
        fputs(resume, f);
        ok = fclose(f) == 0;
    }
    free(insert);
    free(text);
    return ok;
}
