/*
 * Stand-in for Windows path separators under Mono, loaded with LD_PRELOAD into the program (and the
 * test host). The program builds paths such as "db\RSA\" & RSA & "\INN.txt"; Mono's MONO_IOMAP maps
 * them when a file is opened, but not when it is tested (File.Exists, Directory.Exists), listed or
 * created (Directory.CreateDirectory makes a folder whose name holds the backslashes). These wrappers
 * turn every backslash of a path into a slash before the C library sees it, and a test for a path
 * that is not found is retried ignoring letter case, as on Windows.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <dirent.h>
#include <errno.h>
#include <strings.h>
#include <fcntl.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <unistd.h>

/* A copy of the path with slashes, in the caller's buffer, or the path itself when it has none. */
static const char *fix(const char *path, char *buf)
{
    size_t i;
    if (!path || !strchr(path, '\\') || strlen(path) >= 4096) return path;
    for (i = 0; path[i]; i++) buf[i] = path[i] == '\\' ? '/' : path[i];
    buf[i] = 0;
    return buf;
}

/* The path with each missing component replaced by a folder entry that differs only in letter case
   (a missing last component stays, for a file about to be made); NULL when a folder has none. */
static const char *nocase(const char *path, char *out)
{
    static __typeof__(opendir) *od;
    static __typeof__(readdir) *rd;
    static __typeof__(closedir) *cd;
    static __typeof__(access) *ac;
    char comp[4096];
    const char *p = path;
    size_t n = 0;
    if (!od) { od = dlsym(RTLD_NEXT, "opendir"); rd = dlsym(RTLD_NEXT, "readdir"); cd = dlsym(RTLD_NEXT, "closedir"); ac = dlsym(RTLD_NEXT, "access"); }
    if (!path || strlen(path) >= 4000) return NULL;
    out[0] = 0;
    if (*p == '/') { strcpy(out, "/"); n = 1; p++; }
    while (*p) {
        size_t len = strcspn(p, "/");
        memcpy(comp, p, len);
        comp[len] = 0;
        p += len;
        if (*p == '/') p++;
        if (len == 0) continue;
        strcpy(out + n, comp);
        if (ac(out, F_OK) != 0) {
            DIR *d;
            struct dirent *e;
            int found = 0;
            out[n] = 0;
            d = od(n ? out : ".");
            if (!d) return NULL;
            while ((e = rd(d)) != NULL)
                if (strcasecmp(e->d_name, comp) == 0) { strcpy(out + n, e->d_name); found = 1; break; }
            cd(d);
            if (!found && *p) return NULL;
            if (!found) strcpy(out + n, comp);
        }
        n = strlen(out);
        if (*p) { out[n++] = '/'; out[n] = 0; }
    }
    return out;
}

/* Calls the real function on the fixed path; when it is not found, once more ignoring letter case. */
#define NOCASE(call_on)                                                     \
    { int r = call_on(f); char c[4096];                                     \
      if (r != 0 && errno == ENOENT && nocase(f, c)) r = call_on(c);        \
      return r; }

#define REAL(name) static __typeof__(name) *real; if (!real) real = dlsym(RTLD_NEXT, #name)

#define WRAP1(ret, name, T2, a2)                                            \
    ret name(const char *p, T2 a2) { char b[4096]; REAL(name); return real(fix(p, b), a2); }
#define WRAPAT(ret, name, T3, a3)                                           \
    ret name(int d, const char *p, T3 a3) { char b[4096]; REAL(name); return real(d, fix(p, b), a3); }
#define WRAPAT2(ret, name, T3, a3, T4, a4)                                  \
    ret name(int d, const char *p, T3 a3, T4 a4) { char b[4096]; REAL(name); return real(d, fix(p, b), a3, a4); }

int stat(const char *p, struct stat *s) { char b[4096]; const char *f = fix(p, b); REAL(stat);
#define CALL(x) real(x, s)
    NOCASE(CALL)
#undef CALL
}
int stat64(const char *p, struct stat64 *s) { char b[4096]; const char *f = fix(p, b); REAL(stat64);
#define CALL(x) real(x, s)
    NOCASE(CALL)
#undef CALL
}
int lstat(const char *p, struct stat *s) { char b[4096]; const char *f = fix(p, b); REAL(lstat);
#define CALL(x) real(x, s)
    NOCASE(CALL)
#undef CALL
}
int lstat64(const char *p, struct stat64 *s) { char b[4096]; const char *f = fix(p, b); REAL(lstat64);
#define CALL(x) real(x, s)
    NOCASE(CALL)
#undef CALL
}
int access(const char *p, int m) { char b[4096]; const char *f = fix(p, b); REAL(access);
#define CALL(x) real(x, m)
    NOCASE(CALL)
#undef CALL
}
WRAP1(int, chmod, mode_t, m)
WRAP1(int, truncate, off_t, l)
WRAP1(FILE *, fopen, const char *, m)
WRAP1(FILE *, fopen64, const char *, m)
WRAP1(char *, realpath, char *, r)
int utimes(const char *p, const struct timeval t[2]) { char b[4096]; REAL(utimes); return real(fix(p, b), t); }
WRAPAT2(int, fstatat, struct stat *, s, int, f)
WRAPAT2(int, fstatat64, struct stat64 *, s, int, f)
WRAPAT2(int, faccessat, int, m, int, f)
WRAPAT2(int, utimensat, const struct timespec *, t, int, f)
WRAPAT(int, mkdirat, mode_t, m)
WRAPAT(int, unlinkat, int, f)

int statx(int d, const char *p, int f, unsigned int m, struct statx *s)
{
    char b[4096];
    REAL(statx);
    return real(d, fix(p, b), f, m, s);
}

/* Mono creates the parents of a folder from the slashes it sees, so a backslashed path gets its
   missing parents here. */
int mkdir(const char *p, mode_t m)
{
    char b[4096], *c;
    const char *f = fix(p, b);
    REAL(mkdir);
    if (f == b)
        for (c = b + 1; (c = strchr(c, '/')) != NULL; c++) {
            *c = 0;
            real(b, m);
            *c = '/';
        }
    return real(f, m);
}

int rmdir(const char *p) { char b[4096]; REAL(rmdir); return real(fix(p, b)); }
int unlink(const char *p) { char b[4096]; REAL(unlink); return real(fix(p, b)); }
int chdir(const char *p) { char b[4096]; REAL(chdir); return real(fix(p, b)); }
DIR *opendir(const char *p) { char b[4096]; REAL(opendir); return real(fix(p, b)); }

int rename(const char *o, const char *n)
{
    char b1[4096], b2[4096];
    REAL(rename);
    return real(fix(o, b1), fix(n, b2));
}

int link(const char *o, const char *n)
{
    char b1[4096], b2[4096];
    REAL(link);
    return real(fix(o, b1), fix(n, b2));
}

#define WRAPOPEN(name)                                                      \
    int name(const char *p, int f, ...)                                     \
    {                                                                       \
        char b[4096]; mode_t m = 0; va_list ap;                             \
        REAL(name);                                                         \
        va_start(ap, f); if (f & (O_CREAT | O_TMPFILE)) m = va_arg(ap, mode_t); va_end(ap); \
        { const char *x = fix(p, b); char c[4096]; int r = real(x, f, m);   \
          if (r < 0 && errno == ENOENT && nocase(x, c)) r = real(c, f, m);  \
          return r; }                                                       \
    }
WRAPOPEN(open)
WRAPOPEN(open64)

#define WRAPOPENAT(name)                                                    \
    int name(int d, const char *p, int f, ...)                              \
    {                                                                       \
        char b[4096]; mode_t m = 0; va_list ap;                             \
        REAL(name);                                                         \
        va_start(ap, f); if (f & (O_CREAT | O_TMPFILE)) m = va_arg(ap, mode_t); va_end(ap); \
        { const char *x = fix(p, b); char c[4096]; int r = real(d, x, f, m); \
          if (r < 0 && errno == ENOENT && (d == AT_FDCWD || *x == '/') && nocase(x, c)) r = real(d, c, f, m); \
          return r; }                                                       \
    }
WRAPOPENAT(openat)
WRAPOPENAT(openat64)
