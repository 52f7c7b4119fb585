/*
 * Stand-in for the modem lines of a real serial port, preloaded (LD_PRELOAD) into Mono when
 * RS485Loader talks to the RS485 bus stand-in over a pseudo-terminal instead of an RS485 adapter.
 * Mono's SerialPort always sets DTR and RTS when it opens a port (TIOCMGET/TIOCMSET, DtrEnable also
 * TIOCMBIS/TIOCMBIC) and sets rates outside the standard list, such as 512000, through
 * TIOCGSERIAL/TIOCSSERIAL. A pty has no modem lines, the kernel answers ENOTTY and Open fails with
 * "Inappropriate ioctl for device". This ioctl passes every request on and answers just those six
 * with success when the real call fails with ENOTTY: TIOCMGET reads as no lines set, TIOCGSERIAL as
 * a zeroed struct. Build: gcc -shared -fPIC -o bin/libmodemlines.so modemlines.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <sys/ioctl.h>
#include <linux/serial.h>

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, ...);
	va_list ap;
	void *arg;
	int ret;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
	ret = real_ioctl(fd, request, arg);
	if (ret == -1 && errno == ENOTTY) {
		switch (request) {
		case TIOCMGET:
			*(int *)arg = 0;
			return 0;
		case TIOCGSERIAL:
			memset(arg, 0, sizeof(struct serial_struct));
			return 0;
		case TIOCMSET:
		case TIOCMBIS:
		case TIOCMBIC:
		case TIOCSSERIAL:
			return 0;
		}
	}
	return ret;
}
