/*
 * Stand-in for the modem lines of a real serial port; not part of the kit.
 * Mono's SerialPort.Open asks for the modem lines (ioctl TIOCMGET), which a pseudo-terminal
 * refuses with ENOTTY. Loaded with LD_PRELOAD, this answers TIOCMGET, TIOCMSET, TIOCMBIS and
 * TIOCMBIC with success (modem lines 0) exactly when the real call failed with ENOTTY.
 * stubs/start.sh and test.sh build it with gcc.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list args;
    va_start(args, request);
    void *arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    int result = real_ioctl(fd, request, arg);
    if (result == -1 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
