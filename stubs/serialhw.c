/*
 * Stand-in for the serial hardware, the one file of the project not in Visual Basic: native
 * code, preloaded (LD_PRELOAD) into Mono so that its SerialPort can open a Linux
 * pseudo-terminal as if it were a serial port.
 *
 * A pseudo-terminal keeps 8 data bits with no parity and has no modem lines. Here tcsetattr
 * hands the kernel the character size and parity it takes and remembers what was asked,
 * tcgetattr gives that back, and TIOCMGET, TIOCMSET, TIOCMBIS and TIOCMBIC keep their bits.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
#include <termios.h>

#define MAXFD 1024

static tcflag_t asked[MAXFD];
static int remembered[MAXFD];
static int modem[MAXFD];

int tcsetattr(int fd, int when, const struct termios *t)
{
	static int (*real)(int, int, const struct termios *);
	struct termios k = *t;

	if (!real)
		real = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
	if (fd >= 0 && fd < MAXFD) {
		asked[fd] = t->c_cflag & (CSIZE | PARENB | PARODD);
		remembered[fd] = 1;
	}
	k.c_cflag = (k.c_cflag & ~(CSIZE | PARENB | PARODD)) | CS8;
	return real(fd, when, &k);
}

int tcgetattr(int fd, struct termios *t)
{
	static int (*real)(int, struct termios *);
	int r;

	if (!real)
		real = (int (*)(int, struct termios *))dlsym(RTLD_NEXT, "tcgetattr");
	r = real(fd, t);
	if (r == 0 && fd >= 0 && fd < MAXFD && remembered[fd])
		t->c_cflag = (t->c_cflag & ~(CSIZE | PARENB | PARODD)) | asked[fd];
	return r;
}

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real)(int, unsigned long, void *);
	va_list ap;
	void *arg;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real)
		real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
	if (fd >= 0 && fd < MAXFD) {
		switch (request) {
		case TIOCMGET: *(int *)arg = modem[fd]; return 0;
		case TIOCMSET: modem[fd] = *(int *)arg; return 0;
		case TIOCMBIS: modem[fd] |= *(int *)arg; return 0;
		case TIOCMBIC: modem[fd] &= ~*(int *)arg; return 0;
		}
	}
	return real(fd, request, arg);
}
