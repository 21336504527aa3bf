/* Stand-in for kernel32.dll, the Windows DLL that webAppContainer declares: the two entries it calls,
   for Mono on Linux, where strings arrive as UTF-8. Build: gcc -shared -fPIC -o libkernel32.so kernel32.c */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s)) s++;
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Copies value into buf (at most size - 1 characters) and gives its length. */
static int give(const char *value, char *buf, int size)
{
    int n = size > 0 ? (int)strlen(value) : 0;
    if (n > size - 1) n = size - 1;
    if (size > 0) { memcpy(buf, value, n); buf[n] = 0; }
    return n;
}

/* Reads key in [section] of an INI file, else gives the default. */
int GetPrivateProfileString(const char *section, const char *key, const char *def, char *buf, int size, const char *file)
{
    char path[4096], line[4096], *p;
    int in = 0;
    FILE *f;
    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq = strchr(s, '=');
        if (*s == '[') {
            p = strchr(s, ']');
            if (p) *p = 0;
            in = strcasecmp(trim(s + 1), section) == 0;
        } else if (in && eq) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) {
                fclose(f);
                return give(trim(eq + 1), buf, size);
            }
        }
    }
    if (f) fclose(f);
    return give(def ? def : "", buf, size);
}

/* There are no 8.3 names here: the short name is the path written with '/'. */
int GetShortPathNameW(const char *path, char *buf, int size)
{
    int n = give(path, buf, size), i;
    for (i = 0; i < n; i++) if (buf[i] == '\\') buf[i] = '/';
    return n;
}
