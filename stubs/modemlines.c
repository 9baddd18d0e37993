/*
 * Stand-in for the modem lines of a serial device, for the COM printer test only: tests/run
 * builds it and preloads it (LD_PRELOAD) into the test run. The printer there is a socat pty,
 * and Mono's SerialPort reads and sets the modem lines when it opens a port; a pty on Linux
 * 5.13 or later answers those ioctls with ENOTTY, so the port cannot open. Here the four
 * modem-line ioctls (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) succeed on a pty when the system
 * refuses them, with every line read as low; every other call goes to the system unchanged.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>

/* The pty ends: Unix98 slaves (136-143) and the /dev/ptmx master (5, 2). */
static int is_pty(int fd)
{
    struct stat st;
    if (fstat(fd, &st) != 0 || !S_ISCHR(st.st_mode))
        return 0;
    return (major(st.st_rdev) >= 136 && major(st.st_rdev) <= 143) ||
           (major(st.st_rdev) == 5 && minor(st.st_rdev) == 2);
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*system_ioctl)(int, unsigned long, ...);
    va_list args;
    void *arg;
    int result, error;

    va_start(args, request);
    arg = va_arg(args, void *);
    va_end(args);
    if (!system_ioctl)
        system_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");

    result = system_ioctl(fd, request, arg);
    error = errno;
    if (result == -1 && error == ENOTTY && is_pty(fd) &&
        (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
        if (request == TIOCMGET)
            *(int *)arg = 0;
        return 0;
    }
    errno = error;
    return result;
}
