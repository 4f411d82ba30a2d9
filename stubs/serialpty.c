/* Stand-in for a serial device's modem lines, for a pseudo-terminal pair made by socat
 * (socat pty,raw,echo=0,link=A pty,raw,echo=0,link=B). A pty refuses the modem-line ioctls
 * (TIOCMGET, TIOCMSET, TIOCMBIS, TIOCMBIC) that Mono's SerialPort makes when it opens a port.
 * Preloaded with LD_PRELOAD, this ioctl answers them where the pty refuses: it keeps the DTR
 * and RTS lines set by the program and reports the device's lines named in the environment
 * variable SYVIVEX_SERIAL_LIGNES (for example "DSR,CTS"; all of DSR, CTS and CD when unset).
 * Build: gcc -shared -fPIC -o libsyvivexserial.so serialpty.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>

static int lignes = 0;

static int lignes_appareil(void)
{
    const char *etat = getenv("SYVIVEX_SERIAL_LIGNES");

    if (!etat)
        return TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
    return (strstr(etat, "DSR") ? TIOCM_DSR : 0) | (strstr(etat, "CTS") ? TIOCM_CTS : 0) |
           (strstr(etat, "CD") ? TIOCM_CD : 0);
}

int ioctl(int fd, unsigned long requete, ...)
{
    static int (*reel)(int, unsigned long, ...) = 0;
    va_list args;
    void *arg;
    int resultat;

    va_start(args, requete);
    arg = va_arg(args, void *);
    va_end(args);
    if (!reel)
        reel = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
    resultat = reel(fd, requete, arg);
    if (resultat == 0 || (errno != ENOTTY && errno != EINVAL))
        return resultat;

    switch (requete) {
    case TIOCMGET:
        *(int *)arg = lignes | lignes_appareil();
        return 0;
    case TIOCMSET:
        lignes = *(int *)arg & (TIOCM_DTR | TIOCM_RTS);
        return 0;
    case TIOCMBIS:
        lignes |= *(int *)arg & (TIOCM_DTR | TIOCM_RTS);
        return 0;
    case TIOCMBIC:
        lignes &= ~*(int *)arg;
        return 0;
    }
    return resultat;
}
