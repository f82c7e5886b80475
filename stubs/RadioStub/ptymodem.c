/* Preload library for the radio stand-in: a pseudo-terminal has no modem lines, so the ioctls that
 * Mono's SerialPort.Open uses for DTR and RTS fail there ("Inappropriate ioctl for device"). This
 * lets those modem-line ioctls succeed on a pty (reading them as all lines low) and passes every
 * other ioctl through unchanged. Built by stubs/mulai-radio.sh; used through LD_PRELOAD. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
    static int (*asli)(int, unsigned long, void *);
    va_list ap;
    va_start(ap, request);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!asli) asli = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int hasil = asli(fd, request, arg);
    if (hasil < 0 && errno == ENOTTY &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET && arg) *(int *)arg = 0;
        errno = 0;
        return 0;
    }
    return hasil;
}
