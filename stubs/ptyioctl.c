/* Stand-in per le linee di modem di una pty: Mono apre la porta seriale con TIOCMGET/TIOCMSET/
 * TIOCMBIS/TIOCMBIC, che una pty rifiuta. Caricata con LD_PRELOAD, fa riuscire queste chiamate
 * sulle pty (TIOCMGET risponde CTS, DSR e CD) e passa tutte le altre alla libc. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

int ioctl(int fd, unsigned long req, ...)
{
    static int (*vero_ioctl)(int, unsigned long, void *);
    va_list ap;
    va_start(ap, req);
    void *arg = va_arg(ap, void *);
    va_end(ap);
    if (!vero_ioctl)
        vero_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    int r = vero_ioctl(fd, req, arg);
    if (r < 0 && (errno == ENOTTY || errno == EINVAL) &&
        (req == TIOCMGET || req == TIOCMSET || req == TIOCMBIS || req == TIOCMBIC)) {
        if (req == TIOCMGET && arg)
            *(int *)arg = TIOCM_CTS | TIOCM_DSR | TIOCM_CD;
        return 0;
    }
    return r;
}
