/*
 * Stand-in for the device's coredll.dll: only the functions that the programs call.
 * Mono loads it as libcoredll.so for "coredll.dll".
 *
 * Message queues are Unix datagram sockets. The owner's queue is bound at
 * /tmp/coredll-msgq-<process id>-<handle>, so another process opens it by the owner's
 * process id and handle, as OpenMsgQueue does on the device. Each datagram carries the
 * writer's flags (4 bytes) before the message.
 * GetSystemTime/SetSystemTime keep a set time as an offset from the machine's clock,
 * which is never changed.
 */
#include <errno.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>

#define ERROR_INVALID_HANDLE 6
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_TIMEOUT 1460
#define MAX_QUEUES 64
#define MAX_MESSAGE 65536

typedef struct {
    int32_t dwSize, dwFlags, dwMaxMessages, cbMaxMessage, bReadAccess;
} MSGQUEUEOPTIONS;

typedef struct {
    uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

static __thread int last_error;
static int owned[MAX_QUEUES];
static int owned_count;
static int64_t clock_offset_ms;

static void queue_path(struct sockaddr_un *addr, unsigned pid, int handle)
{
    memset(addr, 0, sizeof *addr);
    addr->sun_family = AF_UNIX;
    snprintf(addr->sun_path, sizeof addr->sun_path, "/tmp/coredll-msgq-%u-%d", pid, handle);
}

static int fail(int error)
{
    last_error = error;
    return 0;
}

int GetLastError(void)
{
    return last_error;
}

int CreateMsgQueue(const char *name, MSGQUEUEOPTIONS *options)
{
    struct sockaddr_un addr;
    int fd;
    (void)name;
    (void)options;
    if (owned_count == MAX_QUEUES)
        return fail(ENFILE);
    fd = socket(AF_UNIX, SOCK_DGRAM, 0);
    if (fd < 0)
        return fail(errno);
    queue_path(&addr, (unsigned)getpid(), fd);
    unlink(addr.sun_path);
    if (bind(fd, (struct sockaddr *)&addr, sizeof addr) != 0) {
        int error = errno;
        close(fd);
        return fail(error);
    }
    owned[owned_count++] = fd;
    return fd;
}

int OpenMsgQueue(uint32_t hSrcProc, int hMsgQ, MSGQUEUEOPTIONS *options)
{
    struct sockaddr_un addr;
    int fd;
    (void)options;
    fd = socket(AF_UNIX, SOCK_DGRAM, 0);
    if (fd < 0)
        return fail(errno);
    queue_path(&addr, hSrcProc, hMsgQ);
    if (connect(fd, (struct sockaddr *)&addr, sizeof addr) != 0) {
        close(fd);
        return fail(ERROR_INVALID_HANDLE);
    }
    return fd;
}

int WriteMsgQueue(int hMsgQ, const uint8_t *buffer, int cbDataSize, int dwTimeout, int dwFlags)
{
    uint8_t message[MAX_MESSAGE];
    (void)dwTimeout;
    if (cbDataSize < 0 || cbDataSize > MAX_MESSAGE - 4)
        return fail(ERROR_INSUFFICIENT_BUFFER);
    memcpy(message, &dwFlags, 4);
    memcpy(message + 4, buffer, (size_t)cbDataSize);
    if (send(hMsgQ, message, (size_t)cbDataSize + 4, 0) < 0)
        return fail(errno);
    return 1;
}

int ReadMsgQueue(int hMsgQ, uint8_t *buffer, int cbBufferSize, int *lpNumberOfBytesRead,
                 int dwTimeout, int *pdwFlags)
{
    uint8_t message[MAX_MESSAGE];
    struct pollfd pfd = { hMsgQ, POLLIN, 0 };
    ssize_t got;
    int ready = poll(&pfd, 1, dwTimeout);
    if (ready < 0)
        return fail(errno);
    if (ready == 0)
        return fail(ERROR_TIMEOUT);
    got = recv(hMsgQ, message, sizeof message, 0);
    if (got < 4)
        return fail(got < 0 ? errno : ERROR_INVALID_HANDLE);
    if (got - 4 > cbBufferSize)
        return fail(ERROR_INSUFFICIENT_BUFFER);
    memcpy(pdwFlags, message, 4);
    memcpy(buffer, message + 4, (size_t)(got - 4));
    *lpNumberOfBytesRead = (int)(got - 4);
    return 1;
}

int CloseHandle(intptr_t hObject)
{
    int fd = (int)hObject;
    for (int i = 0; i < owned_count; i++) {
        if (owned[i] == fd) {
            struct sockaddr_un addr;
            queue_path(&addr, (unsigned)getpid(), fd);
            unlink(addr.sun_path);
            owned[i] = owned[--owned_count];
            break;
        }
    }
    if (close(fd) != 0)
        return fail(ERROR_INVALID_HANDLE);
    return 1;
}

static int64_t machine_ms(void)
{
    struct timeval tv;
    gettimeofday(&tv, NULL);
    return (int64_t)tv.tv_sec * 1000 + tv.tv_usec / 1000;
}

void GetSystemTime(SYSTEMTIME *st)
{
    int64_t ms = machine_ms() + clock_offset_ms;
    time_t seconds = (time_t)(ms / 1000);
    struct tm tm;
    gmtime_r(&seconds, &tm);
    st->wYear = (uint16_t)(tm.tm_year + 1900);
    st->wMonth = (uint16_t)(tm.tm_mon + 1);
    st->wDayOfWeek = (uint16_t)tm.tm_wday;
    st->wDay = (uint16_t)tm.tm_mday;
    st->wHour = (uint16_t)tm.tm_hour;
    st->wMinute = (uint16_t)tm.tm_min;
    st->wSecond = (uint16_t)tm.tm_sec;
    st->wMilliseconds = (uint16_t)(ms % 1000);
}

int SetSystemTime(const SYSTEMTIME *st)
{
    struct tm tm;
    memset(&tm, 0, sizeof tm);
    tm.tm_year = st->wYear - 1900;
    tm.tm_mon = st->wMonth - 1;
    tm.tm_mday = st->wDay;
    tm.tm_hour = st->wHour;
    tm.tm_min = st->wMinute;
    tm.tm_sec = st->wSecond;
    clock_offset_ms = (int64_t)timegm(&tm) * 1000 + st->wMilliseconds - machine_ms();
    return 1;
}
