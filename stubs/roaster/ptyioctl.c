/* Part of the roaster stand-in: an LD_PRELOAD library that lets Mono's SerialPort open a
 * pseudo-terminal. Open sets DTR and RTS through the modem-line ioctls, which a pty refuses;
 * here those four succeed (TIOCMGET reads no lines set) and every other ioctl is untouched.
 * Built by the README's setup: gcc -shared -fPIC -o run/ptyioctl.so stubs/roaster/ptyioctl.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real_ioctl)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int result;

    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real_ioctl)
        real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    result = real_ioctl(fd, request, arg);
    if (result == -1 && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    return result;
}
