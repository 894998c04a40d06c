/* Stand-in for a serial cable's modem lines, for the tests and the example only: not part of the library.
 * Mono's SerialPort sets DTR and RTS and reads CTS with the modem-line ioctls, which a pseudo-terminal
 * refuses with ENOTTY. Built into a shared object and put into LD_PRELOAD of the mono process that opens
 * the port, it makes those four requests succeed where they fail so, and TIOCMGET reads CTS, the
 * controller's ready signal, as on and every other line as off. Every other call passes through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    void *arg;
    int rc;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = TIOCM_CTS;
        return 0;
    }
    return rc;
}
