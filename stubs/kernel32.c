/* Stand-in for GetPrivateProfileStringA of Windows' kernel32, for Mono on Linux, where
 * Module1's Declare finds libkernel32.so beside the exe. It reads one value of an INI file:
 * section and key match without regard to case, blanks around key and value are dropped,
 * backslashes in the file's path are taken as slashes. Returns the number of characters copied,
 * as the A function does on a one-byte code page, though Mono hands strings over as UTF-8. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

static int copy(char *dest, int size, const char *src)
{
    int n = (int)strlen(src);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(dest, src, n);
    dest[n] = '\0';
    for (src = dest; *src; src++)
        if ((*src & 0xC0) == 0x80) n--;
    return n;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *dest, int size, const char *file)
{
    char path[4096], line[4096], *p, *eq;
    int inSection = 0;
    FILE *f;

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            p = trim(line);
            if (*p == '[') {
                eq = strchr(p, ']');
                if (eq) *eq = '\0';
                inSection = strcasecmp(trim(p + 1), section) == 0;
            } else if (inSection && *p != ';' && (eq = strchr(p, '=')) != NULL) {
                *eq = '\0';
                if (strcasecmp(trim(p), key) == 0) {
                    fclose(f);
                    return copy(dest, size, trim(eq + 1));
                }
            }
        }
        fclose(f);
    }
    return copy(dest, size, def ? def : "");
}
