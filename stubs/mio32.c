/* Stand-in for MIO32.DLL, the Windows scripted-exchange library declared in src/MioSerialApi.vb.
   Commands run a step at each mioDriver call, on the port through the WSC32.DLL stand-in. */
#include <string.h>

#define MIO_SEND_TO 1
#define MIO_WAIT_FOR 2
#define MIO_QUIET 3
#define MIO_IDLE 0
#define MIO_RUNNING -1
#define WSC_BUSY -100

int SioPutc(int Port, int AscChr);
int SioGetc(int Port);
int SioRxQue(int Port);
int SioTimer(void);

static struct command {
	int cmd, result, pace, pos, len, due;
	char text[256], window[256];
} cmds[20];

static int start(int Port, int cmd, int ms, char **Text)
{
	int r = SioRxQue(Port);
	if (r < 0) return r;
	if (cmds[Port].cmd) return WSC_BUSY;
	memset(&cmds[Port], 0, sizeof cmds[Port]);
	if (Text) strncpy(cmds[Port].text, *Text, sizeof cmds[Port].text - 1);
	cmds[Port].len = strlen(cmds[Port].text);
	cmds[Port].cmd = cmd;
	cmds[Port].pace = ms;
	cmds[Port].due = SioTimer() + (cmd == MIO_SEND_TO ? 0 : ms);
	return 1;
}

int mioSendTo(int Port, int Pace, char **Text) { return start(Port, MIO_SEND_TO, Pace, Text); }
int mioWaitFor(int Port, int TimeOut, char **Text) { return start(Port, MIO_WAIT_FOR, TimeOut, Text); }
int mioQuiet(int Port, int Delay) { return start(Port, MIO_QUIET, Delay, 0); }

static void end(int Port, int result)
{
	cmds[Port].cmd = 0;
	cmds[Port].result = result;
}

int mioDriver(int Port)
{
	if ((unsigned)Port >= 20 || !cmds[Port].cmd) return MIO_IDLE;
	struct command *c = &cmds[Port];
	int ch, late = SioTimer() - c->due >= 0;
	if (c->cmd == MIO_SEND_TO) {
		while (c->pos < c->len && (late || !c->pace) && SioPutc(Port, (unsigned char)c->text[c->pos]) == 1) {
			c->pos++;
			c->due = SioTimer() + c->pace;
			late = 0;
		}
		if (c->pos == c->len) end(Port, 1);
	} else if (c->cmd == MIO_WAIT_FOR && !c->len) {
		end(Port, 1);
	} else {
		while ((ch = SioGetc(Port)) >= 0) {
			if (c->cmd == MIO_QUIET) {
				c->due = SioTimer() + c->pace;
				late = 0;
				continue;
			}
			memmove(c->window, c->window + 1, c->len - 1);
			c->window[c->len - 1] = ch;
			if (!memcmp(c->window, c->text, c->len)) return end(Port, 1), MIO_IDLE;
		}
		if (late) end(Port, c->cmd == MIO_QUIET);
	}
	return c->cmd ? MIO_RUNNING : MIO_IDLE;
}

int mioResult(int Port)
{
	if ((unsigned)Port >= 20) return 0;
	return cmds[Port].cmd ? MIO_RUNNING : cmds[Port].result;
}

int mioBreak(int Port)
{
	if ((unsigned)Port < 20) end(Port, 0);
	return MIO_IDLE;
}
