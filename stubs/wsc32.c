/* Stand-in for WSC32.DLL, the Windows serial library declared in src/WscSerialApi.vb, on Linux
   termios: port n is the device file COM<n+1> in the working folder. Strings come as char **. */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <stdio.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>
#include <linux/serial.h>

#define IE_BADID -1
#define IE_OPEN -2
#define IE_NOPEN -3
#define IE_BYTESIZE -11
#define IE_BAUDRATE -12
#define WSC_NO_DATA -100
#define WSC_RANGE -101
#define WSC_WIN32ERR -103

static int fds[20];             /* descriptor + 1; 0 while closed */
static int ungot[20];           /* byte + 1 put back by SioUnGetc; 0 when none */
static struct serial_icounter_struct seen[20];
static char lasterr[256];

static int syserr(void) { snprintf(lasterr, sizeof lasterr, "%s", strerror(errno)); return WSC_WIN32ERR; }
static int fail(int r) { return r < 0 ? syserr() : r; }
static int refuse(int fd) { int r = syserr(); close(fd); return r; }
#define OPEN(p) if ((unsigned)(p) >= 20 || !fds[p]) return IE_NOPEN; int fd = fds[p] - 1
#define TIO(p) OPEN(p); struct termios t; if (tcgetattr(fd, &t)) return syserr()
#define SET() return tcsetattr(fd, TCSANOW, &t) ? syserr() : 0

static int copyout(char **buffer, const char *src, int n, int size)
{
	if (n > size) n = size;
	memcpy(*buffer, src, n);
	if (n < size) (*buffer)[n] = 0;
	return n;
}

int SioReset(int Port, int RxQueSize, int TxQueSize)
{
	char name[8];
	struct termios t;
	if ((unsigned)Port >= 20) return IE_BADID;
	if (fds[Port]) return IE_OPEN;
	snprintf(name, sizeof name, "COM%d", Port + 1);
	int fd = open(name, O_RDWR | O_NOCTTY | O_NONBLOCK | O_CLOEXEC);
	if (fd < 0) return syserr();
	if (tcgetattr(fd, &t)) return refuse(fd);
	cfmakeraw(&t);
	t.c_cflag |= CLOCAL | CREAD;
	t.c_cc[VMIN] = t.c_cc[VTIME] = 0;
	if (tcsetattr(fd, TCSANOW, &t)) return refuse(fd);
	fds[Port] = fd + 1;
	ungot[Port] = 0;
	ioctl(fd, TIOCGICOUNT, &seen[Port]);
	return 0;
}

int SioDone(int Port)
{
	OPEN(Port);
	fds[Port] = 0;
	return fail(close(fd));
}

int SioBaud(int Port, int BaudCode)
{
	static const speed_t rates[] = { B110, B300, B1200, B2400, B4800, B9600, B19200, B38400, B57600, B115200 };
	TIO(Port);
	if ((unsigned)BaudCode >= 10) return IE_BAUDRATE;
	cfsetispeed(&t, rates[BaudCode]);
	cfsetospeed(&t, rates[BaudCode]);
	SET();
}

/* Linux has one setting for more than one stop bit: the UART makes it 1.5 with 5-bit words, else 2. */
int SioParms(int Port, int Parity, int StopBits, int WordLength)
{
	static const tcflag_t parities[] = { 0, PARENB | PARODD, PARENB, PARENB | CMSPAR | PARODD, PARENB | CMSPAR };
	static const tcflag_t sizes[] = { CS5, CS6, CS7, CS8 };
	TIO(Port);
	if (WordLength < 5 || WordLength > 8) return IE_BYTESIZE;
	if ((unsigned)Parity > 4 || (unsigned)StopBits > 2) return WSC_RANGE;
	t.c_cflag &= ~(PARENB | PARODD | CMSPAR | CSTOPB | CSIZE);
	t.c_cflag |= parities[Parity] | sizes[WordLength - 5] | (StopBits ? CSTOPB : 0);
	SET();
}

int SioFlow(int Port, int Code)
{
	TIO(Port);
	t.c_cflag &= ~CRTSCTS;
	t.c_iflag &= ~(IXON | IXOFF);
	if (Code == 'H') t.c_cflag |= CRTSCTS;
	else if (Code == 'S') t.c_iflag |= IXON | IXOFF;
	else if (Code != 'N') return WSC_RANGE;
	SET();
}

int SioPuts(int Port, char **Buffer, int Size)
{
	OPEN(Port);
	int n = write(fd, *Buffer, Size);
	return n < 0 && errno == EAGAIN ? 0 : fail(n);
}

int SioPutc(int Port, int AscChr)
{
	char c = AscChr, *p = &c;
	return SioPuts(Port, &p, 1);
}

int SioGets(int Port, char **Buffer, int StringSize)
{
	char data[4096];
	int n = 0;
	OPEN(Port);
	if (StringSize > (int)sizeof data) StringSize = sizeof data;
	if (ungot[Port] && StringSize > 0) data[n++] = ungot[Port] - 1, ungot[Port] = 0;
	int r = read(fd, data + n, StringSize - n);
	if (r < 0 && errno != EAGAIN) return syserr();
	if (r > 0) n += r;
	return copyout(Buffer, data, n, StringSize);
}

int SioGetc(int Port)
{
	char c, *p = &c;
	int n = SioGets(Port, &p, 1);
	return n == 1 ? (unsigned char)c : n ? n : WSC_NO_DATA;
}

int SioUnGetc(int Port, int AscChr)
{
	OPEN(Port);
	ungot[Port] = (AscChr & 255) + 1;
	return 0;
}

int SioRxQue(int Port)
{
	int n;
	OPEN(Port);
	return ioctl(fd, FIONREAD, &n) ? syserr() : n + !!ungot[Port];
}

int SioTxQue(int Port)
{
	int n;
	OPEN(Port);
	return ioctl(fd, TIOCOUTQ, &n) ? syserr() : n;
}

int SioRxClear(int Port) { OPEN(Port); ungot[Port] = 0; return fail(tcflush(fd, TCIFLUSH)); }
int SioTxClear(int Port) { OPEN(Port); return fail(tcflush(fd, TCOFLUSH)); }

static int line(int Port, int Cmd, int bit)
{
	int bits;
	OPEN(Port);
	if (Cmd == 'S') return fail(ioctl(fd, TIOCMBIS, &bit));
	if (Cmd == 'C') return fail(ioctl(fd, TIOCMBIC, &bit));
	if (Cmd != 'R') return WSC_RANGE;
	return ioctl(fd, TIOCMGET, &bits) ? syserr() : !!(bits & bit);
}

int SioDTR(int Port, int Cmd) { return line(Port, Cmd, TIOCM_DTR); }
int SioRTS(int Port, int Cmd) { return line(Port, Cmd, TIOCM_RTS); }
int SioCTS(int Port) { return line(Port, 'R', TIOCM_CTS); }
int SioDSR(int Port) { return line(Port, 'R', TIOCM_DSR); }
int SioDCD(int Port) { return line(Port, 'R', TIOCM_CD); }
int SioRI(int Port) { return line(Port, 'R', TIOCM_RI); }

/* The line errors counted by the driver since the last call, as WSC_ bits. */
static int lineerrors(int Port, int fd)
{
	struct serial_icounter_struct now, *old = &seen[Port];
	if (ioctl(fd, TIOCGICOUNT, &now)) return syserr();
	int bits = (now.buf_overrun != old->buf_overrun) | (now.overrun != old->overrun) << 1
		| (now.parity != old->parity) << 2 | (now.frame != old->frame) << 3 | (now.brk != old->brk) << 4;
	*old = now;
	return bits;
}

int SioBrkSig(int Port, int Cmd)
{
	int r;
	OPEN(Port);
	if (Cmd == 'A') return fail(ioctl(fd, TIOCSBRK));
	if (Cmd == 'C') return fail(ioctl(fd, TIOCCBRK));
	if (Cmd != 'D') return WSC_RANGE;
	r = lineerrors(Port, fd);
	return r < 0 ? r : !!(r & 0x10);
}

int SioStatus(int Port, int Mask)
{
	OPEN(Port);
	struct pollfd p = { fd, POLLOUT, 0 };
	int r = lineerrors(Port, fd);
	if (r < 0) return r;
	if (poll(&p, 1, 0) == 0) r |= 0x100;
	return r & Mask;
}

/* The one event a device file reports is data arriving: bit 1 (received a character). */
int SioEvent(int Port, int Mask)
{
	OPEN(Port);
	struct pollfd p = { fd, POLLIN, 0 };
	if (!ungot[Port] && poll(&p, 1, -1) < 0) return syserr();
	return Mask & 1;
}

static int windowsonly(int Port, const char *what)
{
	OPEN(Port);
	(void)fd;
	snprintf(lasterr, sizeof lasterr, "%s: there are none on Linux", what);
	return WSC_WIN32ERR;
}

int SioRead(int Port, int RegVal) { return windowsonly(Port, "UART registers"); }
int SioMessage(int Port, int Handle, int MsgCode, int Mask) { return windowsonly(Port, "window messages"); }

int SioInfo(int Cmd) { return Cmd == 'V' ? 1 : WSC_RANGE; }

int SioTimer(void)
{
	struct timespec ts;
	clock_gettime(CLOCK_MONOTONIC, &ts);
	return ts.tv_sec * 1000 + ts.tv_nsec / 1000000;
}

int SioWinError(char **Buffer, int Size)
{
	return copyout(Buffer, lasterr, strlen(lasterr), Size);
}
