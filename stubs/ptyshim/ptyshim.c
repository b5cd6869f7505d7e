/*
 * Stand-in for the modem lines of a real serial port, for tests under Mono on Linux.
 * Mono's SerialPort sets and reads the modem lines (TIOCMSET, TIOCMBIS, TIOCMBIC, TIOCMGET) when
 * it opens a port; a pseudo-terminal refuses them with ENOTTY. Loaded with LD_PRELOAD, this
 * library lets those four calls succeed where the device refuses them, so that a port name that
 * links to a pty (made by socat) opens and exchanges bytes. Every other ioctl goes through.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY &&
        (request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC || request == TIOCMGET))
    {
        if (request == TIOCMGET && arg)
            *(int *)arg = TIOCM_DTR | TIOCM_RTS | TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        errno = 0;
        return 0;
    }
    return rc;
}
