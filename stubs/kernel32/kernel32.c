/* Stand-in for the Windows kernel32 profile API (INI files), which Mono does not have:
   GetPrivateProfileString, GetPrivateProfileInt and WritePrivateProfileString, as the
   IniHelper classes call them through DllImport("kernel32"). Built into libkernel32.so
   beside the assemblies that call it. Section and key names compare without case. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <unistd.h>
#include <pthread.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Windows paths name folders with backslashes, as the callers pass them: opened with slashes. */
static FILE *open_ini(const char *file, const char *mode)
{
    char name[4096], *c;
    snprintf(name, sizeof name, "%s", file);
    for (c = name; *c; c++) if (*c == '\\') *c = '/';
    return fopen(name, mode);
}

/* Finds key in section of file; copies its value into out (size n). 1 when found. */
static int lookup(const char *section, const char *key, char *out, int n, const char *file)
{
    char line[4096], *p, *eq;
    int in = 0;
    FILE *f = open_ini(file, "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[') {
            char *end = strchr(p, ']');
            if (end) *end = 0;
            in = strcasecmp(trim(p + 1), section) == 0;
        } else if (in && (eq = strchr(p, '=')) != NULL) {
            *eq = 0;
            if (strcasecmp(trim(p), key) == 0) {
                snprintf(out, n, "%s", trim(eq + 1));
                fclose(f);
                return 1;
            }
        }
    }
    fclose(f);
    return 0;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def, char *ret, int size, const char *file)
{
    if (size <= 0) return 0;
    if (!section || !key || !lookup(section, key, ret, size, file))
        snprintf(ret, size, "%s", def ? def : "");
    return (int)strlen(ret);
}

int GetPrivateProfileInt(const char *section, const char *key, int def, const char *file)
{
    char buf[64];
    if (!lookup(section, key, buf, sizeof buf, file)) return def;
    return atoi(buf);
}

/* Sets key in section (adding the section or key when absent); a null value deletes the key. */
long WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    char line[4096], name[4096], *p, *eq;
    int in = 0, done = 0, sawSection = 0;
    size_t cap = 1 << 16, len = 0;
    char *out = malloc(cap);
    FILE *f = open_ini(file, "r");
    if (!out) return 0;
    out[0] = 0;
#define PUT(s) do { size_t l_ = strlen(s); while (len + l_ + 1 > cap) out = realloc(out, cap *= 2); memcpy(out + len, s, l_ + 1); len += l_; } while (0)
    while (f && fgets(line, sizeof line, f)) {
        snprintf(name, sizeof name, "%s", line);
        p = trim(name);
        if (*p == '[') {
            if (in && !done && key && value) { PUT(key); PUT("="); PUT(value); PUT("\n"); done = 1; }
            char *end = strchr(p, ']');
            if (end) *end = 0;
            in = strcasecmp(trim(p + 1), section) == 0;
            if (in) sawSection = 1;
        } else if (in && key && (eq = strchr(p, '=')) != NULL) {
            *eq = 0;
            if (strcasecmp(trim(p), key) == 0) {
                if (!done && value) { PUT(key); PUT("="); PUT(value); PUT("\n"); }
                done = 1;
                continue;
            }
        }
        PUT(line);
        if (len && out[len - 1] != '\n') PUT("\n");
    }
    if (f) fclose(f);
    if (!done && key && value) {
        if (!sawSection) { PUT("["); PUT(section); PUT("]\n"); }
        PUT(key); PUT("="); PUT(value); PUT("\n");
    }
    /* Written beside the file and renamed over it: another program reading it meanwhile (each one reads
       server.ini for its database connections) finds the old text or the new, never an emptied file. */
    snprintf(name, sizeof name, "%s", file);
    for (p = name; *p; p++) if (*p == '\\') *p = '/';
    snprintf(line, sizeof line, "%s.%ld.%lx.tmp", name, (long)getpid(), (unsigned long)pthread_self());
    f = fopen(line, "w");
    if (!f) { free(out); return 0; }
    fputs(out, f);
    fclose(f);
    free(out);
    return rename(line, name) == 0;
}
