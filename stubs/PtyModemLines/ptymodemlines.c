/* Stand-in for a serial device's modem lines, for trying the barcode listener on a socat pty pair:
 * a pty has no modem lines, so its TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC fail, and Mono's
 * SerialPort then refuses to open it. Loaded with LD_PRELOAD, this lets those four requests succeed
 * (TIOCMGET answers no line set) and passes every other request to the C library. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, void *);
    va_list args;
    void *arg;
    int result;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!real_ioctl) real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");

    result = real_ioctl(fd, request, arg);
    if (result == -1 && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET) *(int *)arg = 0;
        return 0;
    }
    return result;
}
