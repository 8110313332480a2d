/* Stand-in helper, preloaded into a program that opens the stand-in's pseudo-terminal with
   Mono's SerialPort: a pty has no modem lines, and Mono's SerialPort fails when it sets DTR/RTS
   (TIOCM* ioctls). This answers those calls as a serial port without lines would and passes
   every other ioctl on. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>
int ioctl(int fd, unsigned long req, ...) {
  va_list ap; va_start(ap, req); void *arg = va_arg(ap, void *); va_end(ap);
  static int (*real)(int, unsigned long, ...) = 0;
  if (!real) real = dlsym(RTLD_NEXT, "ioctl");
  if (req == TIOCMGET) { if (arg) *(int *)arg = 0; return 0; }
  if (req == TIOCMSET || req == TIOCMBIS || req == TIOCMBIC) return 0;
  return real(fd, req, arg);
}
