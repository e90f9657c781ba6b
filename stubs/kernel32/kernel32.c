/* Stand-in for kernel32.dll (a Windows DLL, absent under Mono): only the COM-port calls that
 * Textlink.net's SBasisDiag makes, with its Declare signatures and structures (Pack 1).
 * CreateFile("COMn") opens the file COMn in the working folder (the TA125 stand-in links it to its
 * pseudo-terminal) in raw mode. Handles are file descriptors; Textlinknet.exe.config maps
 * kernel32.dll to this library with a dllmap (os="!windows"). */
#include <fcntl.h>
#include <poll.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

#pragma pack(push, 1)
typedef struct { /* SBasisDiag.DCB: the flags are separate 32-bit values there */
    int32_t DCBlength, BaudRate, fBinary, fParity, fOutxCtsFlow, fOutxDsrFlow, fDtrControl,
        fDsrSensitivity, fTXContinueOnXoff, fOutX, fInX, fErrorChar, fNull, fRtsControl,
        fAbortOnError, fDummy2;
    int16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits; /* Parity 0-4 = N,O,E,M,S; StopBits 0,1,2 = 1,1.5,2 */
    char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    int16_t wReserved1;
} DCB;
typedef struct {
    int32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant,
        WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant;
} COMMTIMEOUTS;
#pragma pack(pop)

#define PURGE_TXABORT 0x1
#define PURGE_RXABORT 0x2
#define PURGE_TXCLEAR 0x4
#define PURGE_RXCLEAR 0x8

static COMMTIMEOUTS timeouts[1024];
static char opened[1024]; /* only handles from CreateFile count: 0 and -1 are never valid, as on Windows */

static int valid(int h) { return h > 0 && h < 1024 && opened[h]; }

static const struct { int baud; speed_t speed; } speeds[] = {
    {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400}, {4800, B4800}, {9600, B9600},
    {19200, B19200}, {38400, B38400}, {57600, B57600}, {115200, B115200}, {230400, B230400}};

static long long now_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

int CreateFile(const char *name, int access, int share, int sa, int disposition, int flags, int tmpl) {
    struct termios tio;
    int h = open(name, O_RDWR | O_NOCTTY);
    if (h < 0) return -1; /* INVALID_HANDLE_VALUE */
    /* share mode 0: exclusive, as Windows opens a COM port */
    if (h == 0 || h >= 1024 || (share == 0 && flock(h, LOCK_EX | LOCK_NB) != 0)) { close(h); return -1; }
    if (tcgetattr(h, &tio) == 0) { cfmakeraw(&tio); tcsetattr(h, TCSANOW, &tio); }
    memset(&timeouts[h], 0, sizeof timeouts[h]);
    opened[h] = 1;
    return h;
}

int CloseHandle(int h) {
    if (!valid(h)) return 0;
    opened[h] = 0;
    return close(h) == 0;
}

int ClearCommError(int h, int lpErrors, int lpStat) { return valid(h); /* a pty has no error state */ }

int SetupComm(int h, int inQueue, int outQueue) { return valid(h); /* the tty keeps its own queues */ }

int PurgeComm(int h, int flags) {
    int rx = flags & (PURGE_RXABORT | PURGE_RXCLEAR), tx = flags & (PURGE_TXABORT | PURGE_TXCLEAR);
    if (!valid(h)) return 0;
    if (rx || tx) tcflush(h, rx && tx ? TCIOFLUSH : rx ? TCIFLUSH : TCOFLUSH);
    return 1;
}

int GetCommState(int h, DCB *dcb) {
    struct termios tio;
    speed_t sp;
    if (!valid(h) || tcgetattr(h, &tio) != 0) return 0;
    memset(dcb, 0, sizeof *dcb);
    dcb->DCBlength = sizeof *dcb;
    sp = cfgetospeed(&tio);
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++)
        if (speeds[i].speed == sp) dcb->BaudRate = speeds[i].baud;
    dcb->fBinary = 1;
    dcb->fParity = (tio.c_cflag & PARENB) != 0;
    switch (tio.c_cflag & CSIZE) { case CS5: dcb->ByteSize = 5; break; case CS6: dcb->ByteSize = 6; break;
                                   case CS7: dcb->ByteSize = 7; break; default: dcb->ByteSize = 8; }
    dcb->Parity = !(tio.c_cflag & PARENB) ? 0 : (tio.c_cflag & CMSPAR) ? ((tio.c_cflag & PARODD) ? 3 : 4)
                                             : (tio.c_cflag & PARODD) ? 1 : 2;
    dcb->StopBits = (tio.c_cflag & CSTOPB) ? 2 : 0;
    dcb->XonChar = tio.c_cc[VSTART];
    dcb->XoffChar = tio.c_cc[VSTOP];
    return 1;
}

/* Reads "BAUD=9600 PARITY=N DATA=8 STOP=1" into the DCB; members the spec leaves out stay as they are. */
int BuildCommDCB(const char *spec, DCB *dcb) {
    char buf[256], *save, *tok;
    strncpy(buf, spec, sizeof buf - 1);
    buf[sizeof buf - 1] = 0;
    for (tok = strtok_r(buf, " ", &save); tok; tok = strtok_r(NULL, " ", &save)) {
        char *val = strchr(tok, '=');
        if (!val) return 0;
        *val++ = 0;
        if (!strcasecmp(tok, "BAUD")) {
            dcb->BaudRate = atoi(val);
        } else if (!strcasecmp(tok, "PARITY")) {
            const char *p = strchr("NOEMS", val[0] & ~0x20);
            if (!val[0] || !p) return 0;
            dcb->Parity = p - "NOEMS";
            dcb->fParity = dcb->Parity != 0;
        } else if (!strcasecmp(tok, "DATA")) {
            int d = atoi(val);
            if (d < 5 || d > 8) return 0;
            dcb->ByteSize = d;
        } else if (!strcasecmp(tok, "STOP")) {
            if (!strcmp(val, "1")) dcb->StopBits = 0;
            else if (!strcmp(val, "1.5")) dcb->StopBits = 1;
            else if (!strcmp(val, "2")) dcb->StopBits = 2;
            else return 0;
        } else {
            return 0;
        }
    }
    dcb->fBinary = 1;
    return 1;
}

int SetCommState(int h, DCB *dcb) {
    struct termios tio;
    size_t i;
    static const tcflag_t sizes[] = {CS5, CS6, CS7, CS8};
    if (!valid(h) || tcgetattr(h, &tio) != 0) return 0;
    for (i = 0; i < sizeof speeds / sizeof speeds[0] && speeds[i].baud != dcb->BaudRate; i++) {}
    if (i == sizeof speeds / sizeof speeds[0] || dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > 4)
        return 0;
    cfsetispeed(&tio, speeds[i].speed);
    cfsetospeed(&tio, speeds[i].speed);
    tio.c_cflag = (tio.c_cflag & ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB)) | sizes[dcb->ByteSize - 5];
    if (dcb->Parity) tio.c_cflag |= PARENB | (dcb->Parity == 1 || dcb->Parity == 3 ? PARODD : 0) | (dcb->Parity >= 3 ? CMSPAR : 0);
    if (dcb->StopBits) tio.c_cflag |= CSTOPB;
    return tcsetattr(h, TCSANOW, &tio) == 0;
}

int SetCommTimeouts(int h, COMMTIMEOUTS *t) {
    if (!valid(h)) return 0;
    timeouts[h] = *t;
    return 1;
}

/* Moves n bytes within multiplier * n + constant ms (no limit when both are 0); on time-out the
 * call succeeds with what was moved by then, as the Windows calls do. */
static int transfer(int h, unsigned char *buf, int n, int *count, int reading) {
    COMMTIMEOUTS *t;
    long long total, deadline;
    *count = 0;
    if (!valid(h)) return 0;
    t = &timeouts[h];
    total = reading ? (long long)t->ReadTotalTimeoutMultiplier * n + t->ReadTotalTimeoutConstant
                    : (long long)t->WriteTotalTimeoutMultiplier * n + t->WriteTotalTimeoutConstant;
    deadline = now_ms() + total;
    while (*count < n) {
        struct pollfd p = {h, reading ? POLLIN : POLLOUT, 0};
        long long left = total ? deadline - now_ms() : -1;
        int r;
        if (total && left <= 0) break;
        r = poll(&p, 1, (int)left);
        if (r == 0) break;
        r = r < 0 ? -1 : reading ? read(h, buf + *count, n - *count) : write(h, buf + *count, n - *count);
        if (r < 0) return 0;
        if (r == 0) break; /* the other end has gone */
        *count += r;
    }
    return 1;
}

int ReadFile(int h, unsigned char *buf, int n, int *nRead, int overlapped) { return transfer(h, buf, n, nRead, 1); }

int WriteFile(int h, unsigned char *buf, int n, int *nWritten, int overlapped) { return transfer(h, buf, n, nWritten, 0); }
