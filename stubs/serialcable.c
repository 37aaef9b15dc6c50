/* Stand-in for the USB serial cable: an LD_PRELOAD library for SP30 under Mono.
   Mono's SerialPort reads and sets the modem lines (DTR, RTS) with TIOCMGET/TIOCMSET/TIOCMBIS/TIOCMBIC,
   which a pseudo-terminal refuses with ENOTTY. Here those calls succeed on a pty as on a cable with no
   modem lines: nothing is set and every line reads low. All other calls pass through unchanged. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int rc = real_ioctl(fd, request, arg);
    if (rc == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return rc;
}
