/*
 * Stand-in for the Windows kernel32.dll functions that B310CTRL declares and calls
 * (clsRS232, clsB310ControlBus, clsB310HdwModule, clsB310ModbusSlv), for Mono on Linux.
 * Mapped by the dllmap in B310CTRL.dll.config; built by run.sh into bin/libkernel32stub.so.
 *
 * A serial port "COMn" (or "\\.\COMn") is a TCP client connection to 127.0.0.1 port
 * B310_COM_TCP_BASE + n (environment, default 47000); whoever plays the far end of the line
 * listens there first. Nothing listening: CreateFile fails with ERROR_FILE_NOT_FOUND.
 * Signatures follow the VB Declares: handles are Int32, OVERLAPPED is five Int32 (20 bytes),
 * DCB is 28 bytes packed, COMMTIMEOUTS five Int32, RtlMoveMemory's length is pointer-sized
 * (IntPtr) and EscapeCommFunction's function an Int32.
 * An overlapped read that cannot finish at once is left pending (ERROR_IO_PENDING) and is
 * carried on, within the COMMTIMEOUTS the code set, by whoever waits on its event
 * (WaitForSingleObject) or asks GetOverlappedResult with bWait; it then signals the event and
 * reports its count in the OVERLAPPED. Writes go out at once. As on a real line, bytes written
 * after the far end has gone are lost without error, and a gone far end sends nothing.
 */
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/socket.h>
#include <arpa/inet.h>
#include <time.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_IO_INCOMPLETE 996
#define ERROR_IO_PENDING 997
#define WAIT_OBJECT_0 0
#define WAIT_TIMEOUT 258
#define WAIT_FAILED (-1)
#define INVALID_HANDLE_VALUE (-1)
#define MAXDWORD 0xFFFFFFFFu
#define PURGE_TXABORT 1
#define PURGE_RXABORT 2
#define PURGE_RXCLEAR 8

typedef struct { int32_t Internal, InternalHigh, Offset, OffsetHigh, hEvent; } OVERLAPPED;
typedef struct { uint32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant,
                 WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant; } COMMTIMEOUTS;
#pragma pack(push, 1)
typedef struct { int32_t DCBlength, BaudRate, Bits1; int16_t wReserved, XonLim, XoffLim;
                 uint8_t ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
                 int16_t wReserved2; } DCB;
#pragma pack(pop)

enum { H_FREE, H_PORT, H_EVENT };
typedef struct {
    int kind;
    /* event */
    int manual, signaled;
    /* port */
    int fd, com, eof, lines;
    DCB dcb;
    COMMTIMEOUTS to;
    /* the pending overlapped read of a port */
    int rd_pending;
    unsigned char *rd_buf;
    uint32_t rd_n, rd_got;
    OVERLAPPED *rd_ovl;
    int32_t rd_event;
    int64_t rd_end, rd_last; /* total deadline (-1 none), time of the last byte (ms) */
} H;

#define NH 256
#define HBASE 0x100
static H mh[NH];
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cv = PTHREAD_COND_INITIALIZER;
static __thread int32_t mlast_error;

static int64_t now_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

static H *get(int32_t h, int kind) {
    int i = (h - HBASE) / 4;
    if (h < HBASE || (h - HBASE) % 4 || i >= NH || mh[i].kind != kind) return NULL;
    return &mh[i];
}

static int32_t alloc(int kind) {
    for (int i = 0; i < NH; i++)
        if (mh[i].kind == H_FREE) {
            memset(&mh[i], 0, sizeof mh[i]);
            mh[i].kind = kind;
            mh[i].fd = -1;
            return HBASE + 4 * i;
        }
    return 0;
}

static void set_event(int32_t ev, int on) {
    H *e = get(ev, H_EVENT);
    if (e) { e->signaled = on; if (on) pthread_cond_broadcast(&cv); }
}

static void rd_complete(H *p) {
    p->rd_pending = 0;
    if (p->rd_ovl) { p->rd_ovl->Internal = 0; p->rd_ovl->InternalHigh = (int32_t)p->rd_got; }
    set_event(p->rd_event, 1);
}

/* Carries the pending read of p on until it completes or wait_end (ms, -1 none) passes.
 * Called and returns with mu held; returns 1 when the read is no longer pending. */
static int rd_progress(H *p, int64_t wait_end) {
    for (;;) {
        if (!p->rd_pending) return 1;
        while (!p->eof && p->rd_got < p->rd_n) {
            ssize_t r = recv(p->fd, p->rd_buf + p->rd_got, p->rd_n - p->rd_got, MSG_DONTWAIT);
            if (r > 0) { p->rd_got += (uint32_t)r; p->rd_last = now_ms(); }
            else if (r == 0 || (errno != EAGAIN && errno != EWOULDBLOCK && errno != EINTR)) p->eof = 1;
            else break;
        }
        int64_t now = now_ms(), end = p->rd_end;
        uint32_t iv = p->to.ReadIntervalTimeout;
        if (iv && iv != MAXDWORD && p->rd_got > 0 && (end < 0 || p->rd_last + iv < end)) end = p->rd_last + iv;
        if (p->rd_got == p->rd_n || (end >= 0 && now >= end)) { rd_complete(p); return 1; }
        int64_t lim = end;
        if (wait_end >= 0 && (lim < 0 || wait_end < lim)) lim = wait_end;
        if (lim >= 0 && now >= lim) return 0;
        struct pollfd pf = { p->fd, POLLIN, 0 };
        int eof = p->eof;
        pthread_mutex_unlock(&mu);
        if (eof) poll(NULL, 0, lim < 0 ? 1000 : (int)(lim - now));
        else poll(&pf, 1, lim < 0 ? -1 : (int)(lim - now));
        pthread_mutex_lock(&mu);
    }
}

int32_t GetLastError(void) { return mlast_error; }

static int32_t fail(int32_t err, int32_t ret) { mlast_error = err; return ret; }

int32_t CreateFile(const char *name, int32_t access, int32_t share, int32_t sec, int32_t disp,
                   int32_t flags, int32_t tmpl) {
    (void)access; (void)share; (void)sec; (void)disp; (void)flags; (void)tmpl;
    if (!name) return fail(ERROR_FILE_NOT_FOUND, INVALID_HANDLE_VALUE);
    if (!strncmp(name, "\\\\.\\", 4)) name += 4;
    char *e;
    long n = strncasecmp(name, "COM", 3) ? 0 : strtol(name + 3, &e, 10);
    if (n < 1 || n > 255 || *e) return fail(ERROR_FILE_NOT_FOUND, INVALID_HANDLE_VALUE);
    pthread_mutex_lock(&mu);
    for (int i = 0; i < NH; i++)
        if (mh[i].kind == H_PORT && mh[i].com == n) {   /* share mode 0: one handle per port */
            pthread_mutex_unlock(&mu);
            return fail(ERROR_ACCESS_DENIED, INVALID_HANDLE_VALUE);
        }
    pthread_mutex_unlock(&mu);
    const char *b = getenv("B310_COM_TCP_BASE");
    int base = b && *b ? atoi(b) : 47000;
    struct sockaddr_in a = { 0 };
    a.sin_family = AF_INET;
    a.sin_port = htons((uint16_t)(base + n));
    a.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    int fd = socket(AF_INET, SOCK_STREAM | SOCK_CLOEXEC, 0);
    if (fd < 0 || connect(fd, (struct sockaddr *)&a, sizeof a) < 0) {
        if (fd >= 0) close(fd);
        return fail(ERROR_FILE_NOT_FOUND, INVALID_HANDLE_VALUE);
    }
    int one = 1;
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
    pthread_mutex_lock(&mu);
    int32_t h = alloc(H_PORT);
    if (!h) { pthread_mutex_unlock(&mu); close(fd); return fail(ERROR_ACCESS_DENIED, INVALID_HANDLE_VALUE); }
    H *p = get(h, H_PORT);
    p->fd = fd;
    p->com = (int)n;
    p->dcb.DCBlength = sizeof(DCB);
    p->dcb.BaudRate = 9600;
    p->dcb.Bits1 = 1;    /* fBinary */
    p->dcb.ByteSize = 8;
    pthread_mutex_unlock(&mu);
    return h;
}

int32_t CreateEvent(int32_t attr, int32_t manual, int32_t initial, const char *name) {
    (void)attr; (void)name;
    pthread_mutex_lock(&mu);
    int32_t h = alloc(H_EVENT);
    H *e = get(h, H_EVENT);
    if (e) { e->manual = manual != 0; e->signaled = initial != 0; }
    pthread_mutex_unlock(&mu);
    return h ? h : fail(ERROR_ACCESS_DENIED, 0);
}

int32_t CloseHandle(int32_t h) {
    pthread_mutex_lock(&mu);
    H *x = get(h, H_PORT);
    if (!x) x = get(h, H_EVENT);
    if (!x) { pthread_mutex_unlock(&mu); return fail(ERROR_INVALID_HANDLE, 0); }
    if (x->kind == H_PORT) close(x->fd);
    else /* a read left pending on this event is dropped; its OVERLAPPED may be freed next */
        for (int i = 0; i < NH; i++)
            if (mh[i].kind == H_PORT && mh[i].rd_pending && mh[i].rd_event == h) mh[i].rd_pending = 0;
    x->kind = H_FREE;
    pthread_cond_broadcast(&cv);
    pthread_mutex_unlock(&mu);
    return 1;
}

int32_t GetCommState(int32_t h, DCB *d) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (p) *d = p->dcb;
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

int32_t SetCommState(int32_t h, DCB *d) {
    if (d->BaudRate <= 0 || d->ByteSize < 5 || d->ByteSize > 8 || d->Parity > 4 || d->StopBits > 2)
        return fail(ERROR_INVALID_PARAMETER, 0);
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (p) p->dcb = *d;
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

/* "baud=9600 parity=E data=8 stop=1": sets the fields named; FALSE if any value is invalid. */
int32_t BuildCommDCB(const char *def, DCB *d) {
    int ok = 1;
    char key[16], val[16];
    const char *s = def ? def : "";
    int used;
    while (sscanf(s, " %15[^= ]=%15s%n", key, val, &used) == 2) {
        s += used;
        if (!strcasecmp(key, "baud")) {
            long v = atol(val);
            if (v > 0) d->BaudRate = (int32_t)v; else ok = 0;
        } else if (!strcasecmp(key, "parity")) {
            const char *c = strchr("noems", val[0] | 0x20);
            if (c && val[0] && !val[1]) d->Parity = (uint8_t)(c - "noems"); else ok = 0;
        } else if (!strcasecmp(key, "data")) {
            int v = atoi(val);
            if (v >= 5 && v <= 8) d->ByteSize = (uint8_t)v; else ok = 0;
        } else if (!strcasecmp(key, "stop")) {
            if (!strcmp(val, "1")) d->StopBits = 0;
            else if (!strcmp(val, "1.5")) d->StopBits = 1;
            else if (!strcmp(val, "2")) d->StopBits = 2;
            else ok = 0;
        } else ok = 0;
    }
    return ok ? 1 : fail(ERROR_INVALID_PARAMETER, 0);
}

int32_t SetCommTimeouts(int32_t h, COMMTIMEOUTS *t) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (p) p->to = *t;
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

int32_t SetupComm(int32_t h, int32_t in, int32_t out) {
    (void)in; (void)out;
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

/* The code passes 0 for both pointers (no error word, no status wanted). */
int32_t ClearCommError(int32_t h, int32_t errs, int32_t stat) {
    (void)errs; (void)stat;
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

/* SETRTS 3, CLEARRTS 4, SETDTR 5, CLEARDTR 6, RESETDEV 7, SETBREAK 8, CLEARBREAK 9 */
int32_t EscapeCommFunction(int32_t h, int32_t func) {
    if (func < 3 || func > 9) return fail(ERROR_INVALID_PARAMETER, 0);
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (p && func != 7) {
        int bit = func < 5 ? 1 : func < 7 ? 2 : 4;  /* RTS, DTR, BREAK */
        if (func == 3 || func == 5 || func == 8) p->lines |= bit; else p->lines &= ~bit;
    }
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

int32_t PurgeComm(int32_t h, int32_t flags) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (p) {
        /* an aborted read is dropped without touching its OVERLAPPED, which Close frees first */
        if (flags & PURGE_RXABORT) p->rd_pending = 0;
        if (flags & PURGE_RXCLEAR) {
            unsigned char junk[512];
            while (!p->eof && recv(p->fd, junk, sizeof junk, MSG_DONTWAIT) > 0) { }
        }
    }
    pthread_mutex_unlock(&mu);
    return p ? 1 : fail(ERROR_INVALID_HANDLE, 0);
}

int32_t ReadFile(int32_t h, unsigned char *buf, int32_t n, int32_t *nread, OVERLAPPED *ovl) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (!p || n < 0) { pthread_mutex_unlock(&mu); return fail(p ? ERROR_INVALID_PARAMETER : ERROR_INVALID_HANDLE, 0); }
    if (nread) *nread = 0;
    p->rd_pending = 1;
    p->rd_buf = buf;
    p->rd_n = (uint32_t)n;
    p->rd_got = 0;
    p->rd_ovl = ovl;
    p->rd_event = ovl ? ovl->hEvent : 0;
    if (ovl) { ovl->Internal = 0x103; ovl->InternalHigh = 0; set_event(p->rd_event, 0); }
    int64_t now = now_ms();
    COMMTIMEOUTS t = p->to;
    if (t.ReadIntervalTimeout == MAXDWORD && !t.ReadTotalTimeoutMultiplier && !t.ReadTotalTimeoutConstant)
        p->rd_end = now;    /* return at once with what has arrived */
    else if (t.ReadTotalTimeoutMultiplier || t.ReadTotalTimeoutConstant)
        p->rd_end = now + (int64_t)t.ReadTotalTimeoutMultiplier * n + t.ReadTotalTimeoutConstant;
    else
        p->rd_end = -1;     /* no total timeout: wait for the full count */
    p->rd_last = now;
    int done = rd_progress(p, ovl ? now : -1);
    if (done && nread) *nread = (int32_t)p->rd_got;
    pthread_mutex_unlock(&mu);
    return done ? 1 : fail(ERROR_IO_PENDING, 0);
}

int32_t WriteFile(int32_t h, const unsigned char *buf, int32_t n, int32_t *nwritten, OVERLAPPED *ovl) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (!p || n < 0) { pthread_mutex_unlock(&mu); return fail(p ? ERROR_INVALID_PARAMETER : ERROR_INVALID_HANDLE, 0); }
    int fd = p->fd;
    pthread_mutex_unlock(&mu);
    for (int32_t off = 0; off < n; ) {
        ssize_t r = send(fd, buf + off, (size_t)(n - off), MSG_NOSIGNAL);
        if (r < 0 && errno == EINTR) continue;
        if (r <= 0) break;  /* far end gone: the bytes are lost, as on an unplugged line */
        off += (int32_t)r;
    }
    if (nwritten) *nwritten = n;
    pthread_mutex_lock(&mu);
    if (ovl) { ovl->Internal = 0; ovl->InternalHigh = n; set_event(ovl->hEvent, 1); }
    pthread_mutex_unlock(&mu);
    return 1;
}

int32_t GetOverlappedResult(int32_t h, OVERLAPPED *ovl, int32_t *n, int32_t wait) {
    pthread_mutex_lock(&mu);
    H *p = get(h, H_PORT);
    if (!p) { pthread_mutex_unlock(&mu); return fail(ERROR_INVALID_HANDLE, 0); }
    if (p->rd_pending && p->rd_ovl == ovl && !(wait && rd_progress(p, -1))) {
        pthread_mutex_unlock(&mu);
        return fail(ERROR_IO_INCOMPLETE, 0);
    }
    if (n) *n = ovl->InternalHigh;
    pthread_mutex_unlock(&mu);
    return 1;
}

int32_t WaitForSingleObject(int32_t h, int32_t ms) {
    int64_t end = ms == -1 ? -1 : now_ms() + (uint32_t)ms;
    pthread_mutex_lock(&mu);
    for (;;) {
        H *e = get(h, H_EVENT);
        if (!e) { pthread_mutex_unlock(&mu); return fail(ERROR_INVALID_HANDLE, WAIT_FAILED); }
        if (!e->signaled)
            for (int i = 0; i < NH; i++)
                if (mh[i].kind == H_PORT && mh[i].rd_pending && mh[i].rd_event == h) { rd_progress(&mh[i], end); break; }
        e = get(h, H_EVENT);
        if (e && e->signaled) {
            if (!e->manual) e->signaled = 0;
            pthread_mutex_unlock(&mu);
            return WAIT_OBJECT_0;
        }
        int64_t now = now_ms();
        if (end >= 0 && now >= end) { pthread_mutex_unlock(&mu); return WAIT_TIMEOUT; }
        struct timespec ts;
        clock_gettime(CLOCK_REALTIME, &ts);
        int64_t left = end < 0 ? 1000 : end - now;
        if (left > 1000) left = 1000;
        ts.tv_sec += left / 1000;
        ts.tv_nsec += (left % 1000) * 1000000;
        if (ts.tv_nsec >= 1000000000) { ts.tv_sec++; ts.tv_nsec -= 1000000000; }
        pthread_cond_timedwait(&cv, &mu, &ts);
    }
}

int32_t QueryPerformanceFrequency(int64_t *f) { *f = 1000000000; return 1; }

int32_t QueryPerformanceCounter(int64_t *c) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    *c = (int64_t)t.tv_sec * 1000000000 + t.tv_nsec;
    return 1;
}

void RtlMoveMemory(void *dst, const void *src, size_t len) { memmove(dst, src, len); }

/* Ends the process at once with the code, no further managed cleanup (as on Windows). */
void ExitProcess(uint32_t code) {
    fflush(NULL);
    _exit((int)code);
}
