/*
 * Stand-in helper for the serial devices (GPS, serial TNC) and the browser, loaded into Mono with LD_PRELOAD by
 * scripts/start.sh. Built there with: gcc -shared -fPIC -O2 -o run/ptyshim.so stubs/serial/ptyshim.c -ldl
 *
 * 1. Modem lines. Mono's SerialPort asks a port for its modem lines (TIOCMGET) and sets DTR/RTS (TIOCMSET, TIOCMBIS,
 *    TIOCMBIC) when it opens it. A pseudo-terminal has no modem lines and fails those requests with ENOTTY, so
 *    SerialPort.Open throws "Inappropriate ioctl for device". On a pty slave (/dev/pts/N) those four requests succeed
 *    here, and TIOCMGET reports DTR, RTS, CTS, DSR and carrier up, as a cabled device would.
 * 2. URLs. Mono's Process.Start(url) with UseShellExecute looks for the URL as a program in the working directory and
 *    on PATH and, not finding one, gives up with "Cannot find the specified file" (it looks xdg-open up but does not
 *    run it). Here a path holding "scheme://" counts as found, and running it runs xdg-open with the URL, as a desktop
 *    would; the stand-in stubs/xdg-open first on PATH writes it to a log.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);

    int result = real_ioctl(fd, request, arg);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        const char *name = ttyname(fd);
        if (name && strncmp(name, "/dev/pts/", 9) == 0) {
            if (request == TIOCMGET && arg) *(int *)arg = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
            errno = 0;
            return 0;
        }
        errno = ENOTTY;
    }
    return result;
}

/* The URL inside a path such as "/work/dir/https://host/page", or NULL when the path holds no "scheme://". */
static const char *url_in(const char *path)
{
    const char *mark = path ? strstr(path, "://") : NULL;
    if (!mark) return NULL;
    const char *start = mark;
    while (start > path && start[-1] != '/') start--;
    if (start == mark || !isalpha((unsigned char)*start)) return NULL;
    for (const char *c = start; c < mark; c++)
        if (!isalnum((unsigned char)*c) && *c != '+' && *c != '-' && *c != '.') return NULL;
    return start;
}

/* A "scheme://" path counts as a program file, so that Mono goes on to run it. */
int stat(const char *path, struct stat *info)
{
    static int (*real_stat)(const char *, struct stat *);
    if (!real_stat) real_stat = (int (*)(const char *, struct stat *))dlsym(RTLD_NEXT, "stat");
    if (url_in(path)) {
        memset(info, 0, sizeof *info);
        info->st_mode = S_IFREG | 0755;
        return 0;
    }
    return real_stat(path, info);
}

int access(const char *path, int mode)
{
    static int (*real_access)(const char *, int);
    if (!real_access) real_access = (int (*)(const char *, int))dlsym(RTLD_NEXT, "access");
    if (url_in(path)) return 0;
    return real_access(path, mode);
}

int execve(const char *path, char *const argv[], char *const envp[])
{
    static int (*real_execve)(const char *, char *const[], char *const[]);
    if (!real_execve) real_execve = (int (*)(const char *, char *const[], char *const[]))dlsym(RTLD_NEXT, "execve");
    const char *url = url_in(path);
    if (url) {
        char *const args[] = {"xdg-open", (char *)url, NULL};
        return execvpe("xdg-open", args, envp);
    }
    return real_execve(path, argv, envp);
}
