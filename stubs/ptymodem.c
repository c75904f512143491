/*
 * Stand-in, written for this project's tests, for the modem-control lines of a serial port on the
 * pseudo-terminal that meter-pty serves: Mono's SerialPort sets RTS when it opens a port, and a pty
 * refuses that ioctl. Preloaded into Mono (LD_PRELOAD) by build.sh, it answers TIOCMGET, TIOCMSET,
 * TIOCMBIS and TIOCMBIC on a terminal that refuses them, keeping each descriptor's lines.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <unistd.h>

static int lines[1024];

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    void *arg;
    int result;
    va_list args;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && (errno == ENOTTY || errno == EINVAL) && fd >= 0 && fd < 1024 && isatty(fd)) {
        switch (request) {
        case TIOCMGET: *(int *)arg = lines[fd]; return 0;
        case TIOCMSET: lines[fd] = *(int *)arg; return 0;
        case TIOCMBIS: lines[fd] |= *(int *)arg; return 0;
        case TIOCMBIC: lines[fd] &= ~*(int *)arg; return 0;
        }
    }
    return result;
}
