/* Stand-in for the desktop's shell-execute of addresses (Mono 6.8 on Linux no longer hands them to xdg-open). */
/*
 * Mono's Process.Start(url) with UseShellExecute first tries to run "<current dir>/<url>" as a
 * program and, when that fails, finds xdg-open but then gives up (upstream mono/mono#19836).
 * Loaded with LD_PRELOAD, this library lets that first try succeed for an address with a scheme
 * ("https://...") right under the current directory, and runs xdg-open from PATH with the
 * address instead. Every other path goes to the C library unchanged.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

/* The address in "<current dir>/<scheme>://...", or NULL for any other path. */
static const char *address_of(const char *path)
{
    char cwd[4096];
    size_t n;
    const char *s;

    if (path == NULL || getcwd(cwd, sizeof cwd) == NULL) return NULL;
    n = strlen(cwd);
    if (strncmp(path, cwd, n) != 0 || path[n] != '/') return NULL;
    s = path + n + 1;
    if (!isalpha((unsigned char)*s)) return NULL;
    while (isalnum((unsigned char)*s) || *s == '+' || *s == '-' || *s == '.') s++;
    return strncmp(s, "://", 3) == 0 ? path + n + 1 : NULL;
}

int access(const char *path, int mode)
{
    static int (*real)(const char *, int);
    if (address_of(path)) return 0;
    if (!real) real = (int (*)(const char *, int))dlsym(RTLD_NEXT, "access");
    return real(path, mode);
}

int stat(const char *path, struct stat *buf)
{
    static int (*real)(const char *, struct stat *);
    if (address_of(path)) {
        memset(buf, 0, sizeof *buf);
        buf->st_mode = S_IFREG | 0755;
        return 0;
    }
    if (!real) real = (int (*)(const char *, struct stat *))dlsym(RTLD_NEXT, "stat");
    return real(path, buf);
}

int execve(const char *path, char *const argv[], char *const envp[])
{
    static int (*real)(const char *, char *const[], char *const[]);
    const char *url = address_of(path);
    if (url) {
        char *const open_argv[] = {"xdg-open", (char *)url, NULL};
        return execvpe("xdg-open", open_argv, envp);
    }
    if (!real) real = (int (*)(const char *, char *const[], char *const[]))dlsym(RTLD_NEXT, "execve");
    return real(path, argv, envp);
}
