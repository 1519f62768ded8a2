/* Stand-in support, not part of any real instrument: an LD_PRELOAD library that lets
   Mono's System.IO.Ports.SerialPort open a pseudo-terminal (the socat pair made by run.sh).
   Every ioctl goes to the real one; only when that fails with ENOTTY (a pty has no modem
   lines or serial_struct) are the serial-port requests Mono makes answered here. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <linux/serial.h>

int ioctl(int fd, unsigned long req, ...)
{
    static int (*real)(int, unsigned long, void *);
    va_list ap; va_start(ap, req); void *arg = va_arg(ap, void *); va_end(ap);
    if (!real) real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int r = real(fd, req, arg);
    if (r == -1 && errno == ENOTTY) {
        switch (req) {
        case TIOCMGET: *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD; return 0;
        case TIOCMSET: case TIOCMBIS: case TIOCMBIC: case TIOCSSERIAL: return 0;
        case TIOCGSERIAL: memset(arg, 0, sizeof(struct serial_struct)); return 0;
        }
        errno = ENOTTY;
    }
    return r;
}
