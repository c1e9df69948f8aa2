/*
 * Stand-in for the two kernel32 profile (INI) calls that DllImports.vb declares, for Mono on Linux.
 * The program's config maps "kernel32" to this library (libkernel32ini.so) with a dllmap.
 * Windows semantics the program relies on: sections and keys match case-insensitively, the value
 * is copied into the caller's buffer cut to nSize-1 characters and its length in characters returned, a missing
 * key gives the default, writing creates the section/key or replaces the value (a NULL value
 * deletes the key), and backslashes in the file path mean slashes here.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_all(const char *file)
{
    char *path = unix_path(file), *buf;
    FILE *f = fopen(path, "rb");
    long n;
    free(path);
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    buf = malloc(n + 1);
    n = (long)fread(buf, 1, n, f);
    buf[n] = 0;
    fclose(f);
    return buf;
}

/* Trims spaces in place and returns the start of the trimmed text. */
static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Section name of a "[name]" line, or NULL. The line is changed in place. */
static char *section_of(char *line)
{
    char *s = trim(line), *e;
    if (*s != '[') return NULL;
    e = strchr(s, ']');
    if (!e) return NULL;
    *e = 0;
    return trim(s + 1);
}

/* Splits "key=value" in place; returns the key and sets *value, or NULL when there is no '='. */
static char *key_of(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq) return NULL;
    *eq = 0;
    *value = trim(eq + 1);
    return trim(line);
}

/* Mono hands the buffer back decoded as UTF-8, so the length the caller cuts it to is counted in
   characters, as the ANSI call counts them on Windows. */
static int chars(const char *s, int bytes)
{
    int i, n = 0;
    for (i = 0; i < bytes; i++)
        if (((unsigned char)s[i] & 0xC0) != 0x80) n++;
    return n;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char *text = read_all(file), *line, *save = NULL, *value = NULL, *found = NULL;
    int in_section = 0, n;
    size_t len;
    if (text && app && key) {
        for (line = strtok_r(text, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save)) {
            char copy[4096], *name;
            strncpy(copy, line, sizeof copy - 1);
            copy[sizeof copy - 1] = 0;
            if ((name = section_of(copy)) != NULL) {
                in_section = strcasecmp(name, app) == 0;
                continue;
            }
            if (in_section && (name = key_of(line, &value)) != NULL && strcasecmp(name, key) == 0) {
                found = value;
                break;
            }
        }
    }
    if (!found) found = (char *)(def ? def : "");
    len = strlen(found);
    if (len >= 2 && (found[0] == '"' || found[0] == '\'') && found[len - 1] == found[0]) {
        found++;
        len -= 2;
    }
    n = size <= 0 ? 0 : (int)(len < (size_t)size - 1 ? len : (size_t)size - 1);
    while (n > 0 && ((unsigned char)found[n] & 0xC0) == 0x80 && (size_t)n < len) n--;
    if (size > 0) {
        memcpy(ret, found, n);
        ret[n] = 0;
    }
    free(text);
    return chars(ret, size > 0 ? n : 0);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *str, const char *file)
{
    char *text = read_all(file), *path, *line, *save = NULL;
    FILE *out;
    int in_section = 0, section_seen = 0, written = 0;
    if (!app) {
        free(text);
        return 0;
    }
    path = unix_path(file);
    out = fopen(path, "wb");
    free(path);
    if (!out) {
        free(text);
        return 0;
    }
    for (line = text ? strtok_r(text, "\r\n", &save) : NULL; line; line = strtok_r(NULL, "\r\n", &save)) {
        char copy[4096], *name, *value;
        strncpy(copy, line, sizeof copy - 1);
        copy[sizeof copy - 1] = 0;
        if ((name = section_of(copy)) != NULL) {
            if (in_section && !written && key && str) {
                fprintf(out, "%s=%s\r\n", key, str);
                written = 1;
            }
            in_section = strcasecmp(name, app) == 0;
            section_seen |= in_section;
            if (in_section && !key) continue;
            fprintf(out, "%s\r\n", line);
            continue;
        }
        if (in_section && !key) continue;
        strncpy(copy, line, sizeof copy - 1);
        if (in_section && (name = key_of(copy, &value)) != NULL && strcasecmp(name, key) == 0) {
            if (str && !written) fprintf(out, "%s=%s\r\n", key, str);
            written = 1;
            continue;
        }
        fprintf(out, "%s\r\n", line);
    }
    if (!written && key && str) {
        if (!section_seen || !in_section) fprintf(out, "[%s]\r\n", app);
        fprintf(out, "%s=%s\r\n", key, str);
    }
    fclose(out);
    free(text);
    return 1;
}
