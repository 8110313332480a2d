/* Stand-in for FTDI's D2XX library (libftd2xx.so, ftd2xx.dll) that JalvoLix's clsFTDI_D2XX
   calls. It has one USB IO-Link master (description "USB <-> Serial", serial number
   "FTIOLM01") while FTD2XX_PORT names a serial port, such as the master stand-in's pty, and
   carries the bytes written and read to and from that port. Only the functions clsFTDI_D2XX
   calls; each returns FT_STATUS (0 = FT_OK).
   Build: gcc -shared -fPIC -o libftd2xx.so ftd2xx.c */
#include <fcntl.h>
#include <poll.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_DEVICE_NOT_OPENED 3
#define FT_IO_ERROR 4
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1u
#define FT_OPEN_BY_DESCRIPTION 2u
#define FT_PURGE_RX 1u
#define FT_PURGE_TX 2u

typedef struct { int fd; } device;

static const char *port(void) { const char *p = getenv("FTD2XX_PORT"); return p && *p ? p : 0; }
static const char *serial(void) { return "FTIOLM01"; }
static const char *description(void) { return "USB <-> Serial"; }

/* FT_LIST_NUMBER_ONLY: the count into *arg1; FT_LIST_BY_INDEX: arg1 is the index, the serial
   number or description of that device goes into the buffer arg2. */
unsigned FT_ListDevices(void *arg1, void *arg2, unsigned flags) {
  if (flags & FT_LIST_NUMBER_ONLY) { *(unsigned *)arg1 = port() ? 1 : 0; return FT_OK; }
  if (!(flags & FT_LIST_BY_INDEX) || !port() || (unsigned)(uintptr_t)arg1 != 0) return FT_DEVICE_NOT_FOUND;
  strcpy((char *)arg2, (flags & FT_OPEN_BY_DESCRIPTION) ? description() : serial());
  return FT_OK;
}

unsigned FT_OpenEx(const char *arg, unsigned flags, void **handle) {
  const char *want = (flags & FT_OPEN_BY_DESCRIPTION) ? description() : serial();
  if (!port() || !arg || strcmp(arg, want) != 0) return FT_DEVICE_NOT_FOUND;
  int fd = open(port(), O_RDWR | O_NOCTTY);
  if (fd < 0) return FT_DEVICE_NOT_OPENED;
  struct termios t;
  if (tcgetattr(fd, &t) == 0) { cfmakeraw(&t); tcsetattr(fd, TCSANOW, &t); }
  device *d = malloc(sizeof *d);
  d->fd = fd;
  *handle = d;
  return FT_OK;
}

unsigned FT_Close(device *d) {
  if (!d) return FT_INVALID_HANDLE;
  close(d->fd);
  free(d);
  return FT_OK;
}

unsigned FT_ResetDevice(device *d) { return d ? FT_OK : FT_INVALID_HANDLE; }

unsigned FT_Purge(device *d, unsigned mask) {
  if (!d) return FT_INVALID_HANDLE;
  int q = (mask & FT_PURGE_RX) && (mask & FT_PURGE_TX) ? TCIOFLUSH : (mask & FT_PURGE_RX) ? TCIFLUSH : TCOFLUSH;
  tcflush(d->fd, q);
  return FT_OK;
}

/* Line settings go to the port's termios; a pty takes them and keeps no line speed. */
unsigned FT_SetBaudRate(device *d, unsigned baud) { (void)baud; return d ? FT_OK : FT_INVALID_HANDLE; }

unsigned FT_SetDataCharacteristics(device *d, unsigned char bits, unsigned char stop, unsigned char parity) {
  if (!d) return FT_INVALID_HANDLE;
  struct termios t;
  if (tcgetattr(d->fd, &t) != 0) return FT_IO_ERROR;
  t.c_cflag &= ~(CSIZE | CSTOPB | PARENB | PARODD);
  t.c_cflag |= bits == 7 ? CS7 : CS8;
  if (stop == 2) t.c_cflag |= CSTOPB;
  if (parity == 1) t.c_cflag |= PARENB | PARODD;
  if (parity == 2) t.c_cflag |= PARENB;
  return tcsetattr(d->fd, TCSANOW, &t) == 0 ? FT_OK : FT_IO_ERROR;
}

unsigned FT_SetFlowControl(device *d, unsigned short flow, unsigned char xon, unsigned char xoff) {
  (void)flow; (void)xon; (void)xoff; return d ? FT_OK : FT_INVALID_HANDLE;
}

/* A pty has no modem lines: RTS and DTR are taken, the status has none set. */
unsigned FT_SetRts(device *d) { return d ? FT_OK : FT_INVALID_HANDLE; }
unsigned FT_SetDtr(device *d) { return d ? FT_OK : FT_INVALID_HANDLE; }
unsigned FT_GetModemStatus(device *d, unsigned *status) {
  if (!d) return FT_INVALID_HANDLE;
  *status = 0;
  return FT_OK;
}

unsigned FT_GetQueueStatus(device *d, unsigned *n) {
  if (!d) return FT_INVALID_HANDLE;
  int k = 0;
  if (ioctl(d->fd, FIONREAD, &k) != 0) return FT_IO_ERROR;
  *n = (unsigned)k;
  return FT_OK;
}

unsigned FT_Write(device *d, const unsigned char *buf, unsigned n, unsigned *written) {
  if (!d) return FT_INVALID_HANDLE;
  unsigned done = 0;
  while (done < n) {
    ssize_t k = write(d->fd, buf + done, n - done);
    if (k <= 0) break;
    done += (unsigned)k;
  }
  *written = done;
  return done == n ? FT_OK : FT_IO_ERROR;
}

/* Returns when n bytes are read or no byte came for a second (then *got tells how many). */
unsigned FT_Read(device *d, unsigned char *buf, unsigned n, unsigned *got) {
  if (!d) return FT_INVALID_HANDLE;
  unsigned done = 0;
  struct pollfd p = { d->fd, POLLIN, 0 };
  while (done < n && poll(&p, 1, 1000) > 0) {
    ssize_t k = read(d->fd, buf + done, n - done);
    if (k <= 0) break;
    done += (unsigned)k;
  }
  *got = done;
  return FT_OK;
}
