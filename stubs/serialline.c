/* Stand-in for a real serial port's driver: preloaded (LD_PRELOAD) into Mono so that its
 * SerialPort works on the pseudo-terminal cable made by socat. On a pseudo-terminal the
 * modem-line calls (RTS, DTR, ...) succeed instead of failing, and opening a /dev/tty*
 * port empties its input, as opening a real port does. Nothing else is changed. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result < 0 && isatty(fd) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        errno = 0;
        return 0;
    }
    return result;
}

/* Opening a real port takes a moment, and what arrives before it is open is lost. */
static int flush_port(const char *path, int fd)
{
    if (fd >= 0 && strncmp(path, "/dev/tty", 8) == 0 && isatty(fd)) {
        usleep(50000);
        tcflush(fd, TCIFLUSH);
    }
    return fd;
}

int open(const char *path, int flags, ...)
{
    static int (*real_open)(const char *, int, mode_t);
    mode_t mode = 0;

    if (flags & (O_CREAT | O_TMPFILE)) {
        va_list ap;
        va_start(ap, flags);
        mode = va_arg(ap, mode_t);
        va_end(ap);
    }
    if (!real_open)
        real_open = (int (*)(const char *, int, mode_t))dlsym(RTLD_NEXT, "open");
    return flush_port(path, real_open(path, flags, mode));
}
