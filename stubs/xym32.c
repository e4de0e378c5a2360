/* Stand-in for XYM32.DLL, the Windows XMODEM/YMODEM library declared in src/XymodemApi.vb.
   Debian's lrzsz (sx, sb, rx, rb) does the protocol work, run without blocking on the port's
   device file COM<n+1>; its messages and exit become the module's answers. Strings come as char **. */
#define _GNU_SOURCE
#include <ctype.h>
#include <fcntl.h>
#include <poll.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

#define XY_IDLE 0
#define XY_RUNNING 1
#define XY_NO_ERROR 0
#define XY_UNKNOWN_ERROR -300
#define XY_ALREADY_ACTIVE_ERROR -301
#define XY_EMPTY_FILE_ERROR -303
#define XY_NOT_NCG_ERROR -305
#define XY_INTERNAL_ERROR -308
#define XY_NO_SUCH_FILE_ERROR -314
#define XY_NOT_ACTIVE_ERROR -315
#define XY_PORT_RANGE_ERROR -316
#define XY_ABORTED_ERROR -318
#define XY_SET_NAK_RATE 52
#define XY_SET_FILES_DIR 58

static const char *errors[] = { "unknown error", "already active", "cannot open", "empty file",
	"no startup character", "not NAK, C or G", "disk read error", "no ACK on EOT", "internal error",
	"cancelled", "out of sync", "too many retries", "bad packet number", "timed out", "no such file",
	"not active", "port out of range", "disk write error", "aborted", "out of memory", "short packet" };

/* What lrzsz prints when it fails, and the error that it stands for. */
static const struct { const char *text; int err; } reports[] = {
	{ "cannot open", -302 }, { "no ack on eot", -307 }, { "cancel", -309 }, { "sync", -310 },
	{ "retry count", -311 }, { "timeout", -313 }, { "close error", -317 } };

static struct port {
	pid_t pid;
	int out, err, reported, packet, drivers, debug, parms[4], npart, nmsgs;
	char name[512], dir[256], into[256], part[256], msgs[4096];
} ports[20];
static int first = 0, last = -1;

#define PORT(p) if ((p) < first || (p) > last) return XY_PORT_RANGE_ERROR; struct port *x = &ports[p]

static int copyout(char **buffer, const char *src, int size)
{
	int n = strlen(src);
	if (n > size) n = size;
	memcpy(*buffer, src, n);
	if (n < size) (*buffer)[n] = 0;
	return n;
}

/* One line that lrzsz printed: a message, and perhaps a block count, a file name or an error. */
static void endline(struct port *x)
{
	char *s = x->part, *n;
	x->part[x->npart] = 0;
	x->npart = 0;
	while (isspace((unsigned char)*s)) s++;
	if (!*s) return;
	if ((n = strstr(s, "sectors/kbytes sent:")) || (n = strstr(s, "Blocks received:")))
		x->packet = atoi(strchr(n, ':') + 1);
	if (!strncmp(s, "Receiving: ", 11))
		snprintf(x->name, sizeof x->name, "%s%s%s", x->into, *x->into ? "/" : "", s + 11);
	for (size_t i = 0; i < sizeof reports / sizeof *reports; i++)
		if (strcasestr(s, reports[i].text)) x->reported = reports[i].err;
	int n2 = strlen(s);
	if (x->nmsgs + n2 < (int)sizeof x->msgs) {
		memcpy(x->msgs + x->nmsgs, s, n2);
		x->msgs[x->nmsgs + n2] = '\n';
		x->nmsgs += n2 + 1;
	}
}

static void drain(struct port *x)
{
	char buf[512];
	int n;
	while ((n = read(x->out, buf, sizeof buf)) > 0)
		for (int i = 0; i < n; i++) {
			if (buf[i] == '\r' || buf[i] == '\n') endline(x);
			else if (x->npart < (int)sizeof x->part - 1) x->part[x->npart++] = buf[i];
		}
}

static void finish(struct port *x, int err)
{
	drain(x);
	endline(x);
	close(x->out);
	x->pid = 0;
	x->err = err;
}

static int check(int Port)
{
	PORT(Port);
	return x->pid ? XY_ALREADY_ACTIVE_ERROR : XY_NO_ERROR;
}

/* Copies between the device and lrzsz until lrzsz closes its end. lrzsz gets a socket, not the
   device: on a pseudo-terminal its flushes would drop bytes that the peer has not read yet. */
static void relay(int dev, int tool)
{
	struct pollfd p[2] = { { dev, POLLIN, 0 }, { tool, POLLIN, 0 } };
	char buf[4096];
	int n;
	while (poll(p, 2, -1) > 0)
		for (int i = 0; i < 2; i++)
			if (p[i].revents) {
				if ((n = read(p[i].fd, buf, sizeof buf)) <= 0) return;
				write(p[!i].fd, buf, n);
			}
}

/* Runs argv[0..n) on the port's device, in folder dir if one is given, in a process group of its own
   whose leader relays for it and exits with its outcome. */
static int launch(int Port, char **argv, int n, const char *file, const char *dir)
{
	struct port *x = &ports[Port];
	char dev[8], tenths[16];
	int pipefd[2], sv[2], status;
	if (x->debug) argv[n++] = "-vv";
	if (x->parms[0] && argv[0][0] == 'r') /* the receiver's time-out is its NAK rate, in tenths of a second */
		snprintf(tenths, sizeof tenths, "-t%d", x->parms[0]), argv[n++] = tenths;
	argv[n++] = (char *)file;
	argv[n] = 0;
	snprintf(dev, sizeof dev, "COM%d", Port + 1);
	if (pipe2(pipefd, O_CLOEXEC)) return XY_INTERNAL_ERROR;
	fcntl(pipefd[0], F_SETFL, O_NONBLOCK);
	sigset_t all, old;
	sigfillset(&all);
	pthread_sigmask(SIG_SETMASK, &all, &old); /* no signal reaches the caller's handlers in the copy */
	pid_t pid = fork();
	if (!pid) {
		setpgid(0, 0);
		for (int sig = 1; sig < 32; sig++)
			signal(sig, sig == SIGPIPE ? SIG_IGN : SIG_DFL);
		pthread_sigmask(SIG_SETMASK, &old, 0);
		dup2(pipefd[1], 2);
		int d = open(dev, O_RDWR | O_NOCTTY | O_CLOEXEC);
		if (d < 0 || socketpair(AF_UNIX, SOCK_STREAM | SOCK_CLOEXEC, 0, sv)) perror(dev), _exit(127);
		pid_t tool = fork();
		if (!tool) {
			dup2(sv[1], 0);
			dup2(sv[1], 1);
			if (dir && chdir(dir)) perror(dir), _exit(127);
			execvp(argv[0], argv);
			perror(argv[0]);
			_exit(127);
		}
		close(sv[1]);
		signal(SIGTERM, SIG_IGN); /* xyAbort stops the tool, whose last words still pass */
		relay(d, sv[0]);
		close(sv[0]);
		waitpid(tool, &status, 0);
		_exit(status != 0);
	}
	pthread_sigmask(SIG_SETMASK, &old, 0);
	close(pipefd[1]);
	if (pid < 0) return close(pipefd[0]), XY_INTERNAL_ERROR;
	setpgid(pid, pid);
	x->pid = pid;
	x->out = pipefd[0];
	x->err = x->reported = x->packet = x->drivers = x->npart = x->nmsgs = 0;
	snprintf(x->into, sizeof x->into, "%s", dir ? dir : "");
	snprintf(x->name, sizeof x->name, "%s", file ? file : "");
	return XY_NO_ERROR;
}

int xyAcquire(int First, int Last)
{
	if (First < 0 || Last > 19 || First > Last) return XY_PORT_RANGE_ERROR;
	first = First;
	last = Last;
	return XY_NO_ERROR;
}

int xyAbort(int Port)
{
	PORT(Port);
	if (!x->pid) return XY_NOT_ACTIVE_ERROR;
	kill(-x->pid, SIGTERM);
	waitpid(x->pid, 0, 0);
	finish(x, XY_ABORTED_ERROR);
	return XY_NO_ERROR;
}

int xyRelease(void)
{
	for (int p = first; p <= last; p++) xyAbort(p);
	first = 0;
	last = -1;
	return XY_NO_ERROR;
}

int xyStartTx(int Port, char **Buffer, int OneKflag, int Batch)
{
	struct stat st;
	char *argv[8] = { Batch ? "sb" : "sx" };
	int r = check(Port);
	if (r) return r;
	if (stat(*Buffer, &st)) return XY_NO_SUCH_FILE_ERROR;
	if (!st.st_size) return XY_EMPTY_FILE_ERROR;
	if (OneKflag) argv[1] = "-k";
	return launch(Port, argv, OneKflag ? 2 : 1, *Buffer, 0);
}

/* lrzsz has no streaming receive: 'G' takes CRC blocks, as 'C' does. */
int xyStartRx(int Port, char **Buffer, int NCGchar, int Batch)
{
	char *argv[8] = { Batch ? "rb" : "rx", "-c" };
	int r = check(Port);
	if (r) return r;
	if (NCGchar != 'C' && NCGchar != 'G' && NCGchar != 21) return XY_NOT_NCG_ERROR;
	const char *dir = Batch && *ports[Port].dir ? ports[Port].dir : 0;
	return launch(Port, argv, NCGchar == 21 ? 1 : 2, Batch ? 0 : *Buffer, dir);
}

int xyDriver(int Port)
{
	int status;
	PORT(Port);
	x->drivers++;
	if (!x->pid) return XY_IDLE;
	drain(x);
	if (waitpid(x->pid, &status, WNOHANG) != x->pid) return XY_RUNNING;
	finish(x, WIFEXITED(status) && !WEXITSTATUS(status) ? XY_NO_ERROR : x->reported ? x->reported : XY_UNKNOWN_ERROR);
	return XY_IDLE;
}

int xyGetParameter(int Port, int ParmName)
{
	struct stat st;
	PORT(Port);
	switch (ParmName) { /* the XY_GET_ selectors that lrzsz gives a figure for */
	case 0: return x->err;
	case 2: return x->packet;
	case 3: return x->pid ? XY_RUNNING : XY_IDLE;
	case 4: return stat(x->name, &st) ? 0 : st.st_size;
	case 6: return x->debug;
	case 11: return x->drivers;
	case 12: case 13: return 1;
	}
	return XY_UNKNOWN_ERROR;
}

int xySetParameter(int Port, int ParmName, int ParmValue)
{
	PORT(Port);
	if (ParmName < XY_SET_NAK_RATE || ParmName > XY_SET_NAK_RATE + 3) return XY_UNKNOWN_ERROR;
	x->parms[ParmName - XY_SET_NAK_RATE] = ParmValue;
	return XY_NO_ERROR;
}

int xySetString(int Port, int ParmName, char **Text)
{
	PORT(Port);
	if (ParmName != XY_SET_FILES_DIR) return XY_UNKNOWN_ERROR;
	snprintf(x->dir, sizeof x->dir, "%s", *Text);
	return XY_NO_ERROR;
}

int xyGetFileName(int Port, char **Text, int Size)
{
	PORT(Port);
	return copyout(Text, x->name, Size);
}

int xyGetMessage(int Port, char **Text, int Size)
{
	PORT(Port);
	char *end = memchr(x->msgs, '\n', x->nmsgs);
	if (!end) return 0;
	*end = 0;
	int n = copyout(Text, x->msgs, Size);
	x->nmsgs -= end + 1 - x->msgs;
	memmove(x->msgs, end + 1, x->nmsgs);
	return n;
}

void xyError(int Port, char **cText)
{
	int err = Port < first || Port > last ? XY_PORT_RANGE_ERROR : ports[Port].err;
	snprintf(*cText, strlen(*cText) + 1, "%s", err ? errors[XY_UNKNOWN_ERROR - err] : "no error");
}

int xyDebug(int Port)
{
	PORT(Port);
	return x->debug = 1;
}
