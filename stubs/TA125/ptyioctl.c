/* TA125 stand-in: the modem-control lines of its pseudo-terminal, preloaded (LD_PRELOAD) into the tests and into
 * TextLink V3 (ptyioctl.targets builds it beside them).
 * Mono 6.8's SerialPort.Open sets DTR and RTS (ioctl TIOCMGET/TIOCMSET) and accepts a pseudo-terminal only
 * when the kernel answers EINVAL; kernels since 5.13 answer ENOTTY, so the port can't be opened. Here a
 * pseudo-terminal answers those calls as a port whose lines are all off; every other call goes to libc. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET) *(int *)arg = 0;
        return 0;
    }
    return result;
}
