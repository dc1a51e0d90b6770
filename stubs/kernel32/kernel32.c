/* Stand-in for the one Win32 call the site makes: GetPrivateProfileStringW of kernel32, which reads
 * a value from an INI file. Mono maps `Declare ... Lib "kernel32"` to libkernel32.so.
 * A VB Declare passes every ByVal String by reference (VBByRefStr), which Mono marshals as an 8-bit
 * UTF-8 buffer: so the section, key, default and file name arrive as UTF-8, and the value is written
 * into the return buffer as UTF-8 with a terminating NUL; Mono copies it back into the caller's
 * String. The rest of the buffer is filled with spaces, as the caller's Space(n) buffer is on
 * Windows, so that trimming the copied-back String leaves the value and its NUL. Sections and keys
 * match without regard to case, as on Windows. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e;
    while (*s && isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Finds key in section of the file; returns a malloc'd copy of the value or NULL. The file name
 * may use backslashes, which are read as slashes. */
static char *lookup(const char *file, const char *section, const char *key)
{
    char line[16384], *path, *p, *found = NULL;
    int in_section = 0;
    FILE *f;
    path = strdup(file);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    free(path);
    if (!f) return NULL;
    while (!found && fgets(line, sizeof line, f)) {
        char *l = line, *eq;
        if ((unsigned char)l[0] == 0xEF && (unsigned char)l[1] == 0xBB && (unsigned char)l[2] == 0xBF) l += 3;
        l = trim(l);
        if (*l == ';' || *l == 0) continue;
        if (*l == '[') {
            char *close = strchr(l, ']');
            if (close) *close = 0;
            in_section = strcasecmp(trim(l + 1), section) == 0;
            continue;
        }
        if (!in_section || !(eq = strchr(l, '='))) continue;
        *eq = 0;
        if (strcasecmp(trim(l), key) == 0) found = strdup(trim(eq + 1));
    }
    fclose(f);
    return found;
}

int GetPrivateProfileStringW(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char *value = (app && key && file) ? lookup(file, app, key) : NULL;
    const char *src = value ? value : (def ? def : "");
    int len = 0;
    if (size > 0 && ret) {
        len = (int)strlen(src);
        if (len > size - 1) len = size - 1;
        memcpy(ret, src, len);
        ret[len] = 0;
        if (size > len + 1) memset(ret + len + 1, ' ', size - (len + 1));
    }
    free(value);
    return len;
}
