/* Stand-in for the two Windows ini calls that CustomIniFile declares from "Kernel32"
   (GetPrivateProfileString, WritePrivateProfileString), built into libKernel32.so for Mono.
   It keeps the Windows rules the callers rely on: the default comes back when the file, the
   section or the key is absent; section and key names are matched without case; a write
   creates the file, the section or the key; a '\' in the path is read as '/'. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *p) {
    char *s = strdup(p), *c;
    for (c = s; *c; c++) if (*c == '\\') *c = '/';
    return s;
}

static char *read_all(const char *path) {
    FILE *f = fopen(path, "rb");
    long n;
    char *buf;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END); n = ftell(f); fseek(f, 0, SEEK_SET);
    buf = malloc(n + 1);
    n = (long)fread(buf, 1, n, f);
    buf[n] = 0;
    fclose(f);
    return buf;
}

static char *trim(char *s) {
    char *e;
    while (*s == ' ' || *s == '\t') s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) e--;
    *e = 0;
    return s;
}

/* Finds the line of [section] (returns its section line end) and of key within it.
   key_start and key_end mark the whole key line; sec_end is where a new key goes. */
static int locate(char *text, const char *section, const char *key,
                  long *key_start, long *key_end, long *sec_end, char **value) {
    char *line = text, *next, buf[1024];
    int in_section = 0, found_section = 0;
    while (*line) {
        size_t len;
        next = strchr(line, '\n');
        len = next ? (size_t)(next - line) : strlen(line);
        if (len >= sizeof(buf)) len = sizeof(buf) - 1;
        memcpy(buf, line, len); buf[len] = 0;
        char *t = trim(buf);
        if (*t == '[') {
            char *close = strchr(t, ']');
            if (close) *close = 0;
            in_section = strcasecmp(trim(t + 1), section) == 0;
            if (in_section) { found_section = 1; *sec_end = (next ? next + 1 : line + strlen(line)) - text; }
        } else if (in_section) {
            char *eq = strchr(t, '=');
            if (len > 0 && *t) *sec_end = (next ? next + 1 : line + strlen(line)) - text;
            if (eq) {
                *eq = 0;
                if (strcasecmp(trim(t), key) == 0) {
                    *key_start = line - text;
                    *key_end = (next ? next + 1 : line + strlen(line)) - text;
                    if (value) *value = strdup(trim(eq + 1));
                    return 2;
                }
            }
        }
        if (!next) break;
        line = next + 1;
    }
    return found_section;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *out, int size, const char *file) {
    char *path = unix_path(file), *text = read_all(path), *value = NULL;
    long ks = 0, ke = 0, se = 0;
    const char *result = def ? def : "";
    if (text && section && key && locate(text, section, key, &ks, &ke, &se, &value) == 2)
        result = value;
    if (size > 0) { strncpy(out, result, size - 1); out[size - 1] = 0; }
    free(value); free(text); free(path);
    return size > 0 ? (int)strlen(out) : 0;
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file) {
    char *path = unix_path(file), *text = read_all(path);
    long ks = 0, ke = 0, se = 0;
    int where;
    FILE *f;
    if (!text) text = strdup("");
    where = (section && key) ? locate(text, section, key, &ks, &ke, &se, NULL) : -1;
    f = fopen(path, "wb");
    free(path);
    if (!f || where < 0) { if (f) fclose(f); free(text); return 0; }
    if (where == 2) {                       /* replace the key's line */
        fwrite(text, 1, ks, f);
        fprintf(f, "%s=%s\n", key, value ? value : "");
        fputs(text + ke, f);
    } else if (where == 1) {                /* append the key at the end of its section */
        fwrite(text, 1, se, f);
        if (se > 0 && text[se - 1] != '\n') fputc('\n', f);
        fprintf(f, "%s=%s\n", key, value ? value : "");
        fputs(text + se, f);
    } else {                                /* new section at the end of the file */
        fputs(text, f);
        if (*text && text[strlen(text) - 1] != '\n') fputc('\n', f);
        fprintf(f, "[%s]\n%s=%s\n", section, key, value ? value : "");
    }
    fclose(f);
    free(text);
    return 1;
}
