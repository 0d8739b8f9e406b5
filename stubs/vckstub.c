/*
 * Stand-in, not the real thing: the Windows natives that the VibraCHECK library calls
 * (kernel32's events, Sleep and critical sections; the C run-time names glibc lacks) and the
 * FTDI D2XX driver with a simulated VibraCHECK behind it, for running off Windows.
 * VibraCHECK.dll.config maps ftd2xx.dll, kernel32.dll and msvcrt.dll to this library; the other
 * C run-time names (strncpy, fopen, ...) come from glibc, on which it depends.
 *
 * The device's memory is the file named by VCK_DEVICE: the device is plugged in while that file
 * exists. It answers the frames of DESIGN.md ('R', 'W', 'T', 'S', big-endian, ended by the 16-bit
 * sum of the bytes before it) at the speed FT_SetBaudRate set, 10 bits a byte.
 */
#include <dlfcn.h>
#include <math.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

/* ---- kernel32 ---- */

typedef struct {
    pthread_mutex_t lock;
    pthread_cond_t cond;
    int manual, set;
} event_t;

void *CreateEventA(void *attributes, int manual_reset, int initial_state, const char *name)
{
    event_t *e = calloc(1, sizeof *e);
    pthread_mutex_init(&e->lock, NULL);
    pthread_cond_init(&e->cond, NULL);
    e->manual = manual_reset;
    e->set = initial_state;
    return e;
}

int SetEvent(void *handle)
{
    event_t *e = handle;
    pthread_mutex_lock(&e->lock);
    e->set = 1;
    pthread_cond_broadcast(&e->cond);
    pthread_mutex_unlock(&e->lock);
    return 1;
}

#define INFINITE 0xFFFFFFFFu
#define WAIT_OBJECT_0 0u
#define WAIT_TIMEOUT 0x102u
#define WAIT_FAILED 0xFFFFFFFFu

static void add_ms(struct timespec *t, uint32_t ms)
{
    t->tv_sec += ms / 1000;
    t->tv_nsec += (long)(ms % 1000) * 1000000L;
    if (t->tv_nsec >= 1000000000L) {
        t->tv_sec++;
        t->tv_nsec -= 1000000000L;
    }
}

/*
 * Windows ends a process's threads when it exits; Mono instead waits for every thread to leave
 * native code. An endless wait therefore looks, every 100 ms, whether the runtime is shutting
 * down, and then fails (WAIT_FAILED), which ends the waiting thread's loop.
 */
static int host_exiting(void)
{
    static int (*shutting_down)(void);
    if (shutting_down == NULL)
        shutting_down = (int (*)(void))dlsym(RTLD_DEFAULT, "mono_runtime_is_shutting_down");
    return shutting_down != NULL && shutting_down();
}

uint32_t WaitForSingleObject(void *handle, uint32_t ms)
{
    event_t *e = handle;
    struct timespec until, slice;
    int signalled, exiting = 0;

    clock_gettime(CLOCK_REALTIME, &until);
    add_ms(&until, ms);
    pthread_mutex_lock(&e->lock);
    while (!e->set && !exiting) {
        if (ms == INFINITE) {
            clock_gettime(CLOCK_REALTIME, &slice);
            add_ms(&slice, 100);
            pthread_cond_timedwait(&e->cond, &e->lock, &slice);
            exiting = !e->set && host_exiting();
        } else if (pthread_cond_timedwait(&e->cond, &e->lock, &until) != 0) {
            break;
        }
    }
    signalled = e->set;
    if (signalled && !e->manual)
        e->set = 0;
    pthread_mutex_unlock(&e->lock);
    return signalled ? WAIT_OBJECT_0 : exiting ? WAIT_FAILED : WAIT_TIMEOUT;
}

uint32_t SignalObjectAndWait(void *to_signal, void *to_wait, uint32_t ms, int alertable)
{
    SetEvent(to_signal);
    return WaitForSingleObject(to_wait, ms);
}

void Sleep(uint32_t ms)
{
    usleep((useconds_t)ms * 1000u);
}

/* A critical section holds a pointer to a recursive mutex, as Windows' own is recursive. */
void InitializeCriticalSection(void *section)
{
    pthread_mutexattr_t attr;
    pthread_mutex_t *m = malloc(sizeof *m);
    pthread_mutexattr_init(&attr);
    pthread_mutexattr_settype(&attr, PTHREAD_MUTEX_RECURSIVE);
    pthread_mutex_init(m, &attr);
    *(pthread_mutex_t **)section = m;
}

void EnterCriticalSection(void *section)
{
    pthread_mutex_lock(*(pthread_mutex_t **)section);
}

void LeaveCriticalSection(void *section)
{
    pthread_mutex_unlock(*(pthread_mutex_t **)section);
}

/* ---- msvcrt ---- */

int _finite(double x)
{
    return isfinite(x) ? 1 : 0;
}

/* ---- ftd2xx and the simulated VibraCHECK ---- */

#define FT_OK 0u
#define FT_INVALID_HANDLE 1u
#define FT_DEVICE_NOT_FOUND 2u
#define FT_IO_ERROR 4u

#define MEMORY_SIZE 0x10000u
#define CLOCK_OFFSET 0x16u
#define SECONDS_1970_TO_2000 946684800L

typedef struct {
    int open;
    uint32_t baud, read_timeout;
    uint8_t request[512];
    size_t requested;
    uint8_t reply[512];
    size_t replied, taken;
} device_t;

static int plugged(void)
{
    const char *image = getenv("VCK_DEVICE");
    return image != NULL && access(image, F_OK) == 0;
}

/* Reads or writes the device image; -1 when the image is gone or the range is outside it. */
static int memory(int write, uint32_t addr, uint8_t *buffer, size_t size)
{
    const char *image = getenv("VCK_DEVICE");
    FILE *fp;
    size_t done;

    if (image == NULL || addr + size > MEMORY_SIZE || (fp = fopen(image, write ? "r+b" : "rb")) == NULL)
        return -1;
    fseek(fp, (long)addr, SEEK_SET);
    if (write) {
        done = fwrite(buffer, 1, size, fp);
    } else {
        done = fread(buffer, 1, size, fp);
        memset(buffer + done, 0, size - done); /* a short image reads as zeros */
        done = size;
    }
    fclose(fp);
    return done == size ? 0 : -1;
}

static uint16_t sum(const uint8_t *p, size_t size)
{
    uint16_t s = 0;
    while (size--)
        s = (uint16_t)(s + *p++);
    return s;
}

static uint32_t be(const uint8_t *p, int size)
{
    uint32_t v = 0;
    while (size--)
        v = v << 8 | *p++;
    return v;
}

static void put_be(uint8_t *p, uint32_t v, int size)
{
    while (size--) {
        p[size] = (uint8_t)v;
        v >>= 8;
    }
}

static int32_t device_clock(void)
{
    uint8_t offset[4];
    if (memory(0, CLOCK_OFFSET, offset, 4) != 0)
        return 0;
    return (int32_t)(time(NULL) - SECONDS_1970_TO_2000) + (int32_t)be(offset, 4);
}

/* Length of the frame at the head of the request, 0 while incomplete, -1 if unknown. */
static long frame_length(const uint8_t *q, size_t have)
{
    switch (q[0]) {
    case 'R': return 8;
    case 'T': return 3;
    case 'S': return 7;
    case 'W': return have < 6 ? 0 : 8 + (long)be(q + 4, 2);
    default: return -1;
    }
}

/* Answers one whole frame; a wrong sum, a bad range or a missing image give no reply. */
static void answer(device_t *d, uint8_t *q, size_t size)
{
    uint8_t *r = d->reply;
    size_t n = 0;
    uint32_t count;

    d->replied = d->taken = 0;
    if (sum(q, size - 2) != be(q + size - 2, 2))
        return;
    switch (q[0]) {
    case 'R':
        count = be(q + 4, 2);
        if (count > sizeof d->reply - 2 || memory(0, be(q + 1, 3), r, count) != 0)
            return;
        n = count;
        break;
    case 'W':
        if (memory(1, be(q + 1, 3), q + 6, be(q + 4, 2)) != 0)
            return;
        r[n++] = 0;
        break;
    case 'T':
        if (!plugged())
            return;
        put_be(r, (uint32_t)device_clock(), 4);
        n = 4;
        break;
    case 'S': {
        uint8_t offset[4];
        put_be(offset, be(q + 1, 4) - (uint32_t)(time(NULL) - SECONDS_1970_TO_2000), 4);
        if (memory(1, CLOCK_OFFSET, offset, 4) != 0)
            return;
        r[n++] = 0;
        break;
    }
    }
    put_be(r + n, sum(r, n), 2);
    d->replied = n + 2;
}

static void wire_time(device_t *d, size_t bytes)
{
    usleep((useconds_t)(bytes * 10u * 1000000ull / d->baud));
}

uint32_t FT_Open(int number, void **handle)
{
    device_t *d;
    if (number != 0 || !plugged())
        return FT_DEVICE_NOT_FOUND;
    d = calloc(1, sizeof *d);
    d->open = 1;
    d->baud = 9600;
    d->read_timeout = 1000;
    *handle = d;
    return FT_OK;
}

/* A closed handle stays allocated, so a late call on it fails instead of touching freed memory. */
uint32_t FT_Close(void *handle)
{
    device_t *d = handle;
    if (d == NULL || !d->open)
        return FT_INVALID_HANDLE;
    d->open = 0;
    return FT_OK;
}

uint32_t FT_SetBaudRate(void *handle, uint32_t baud)
{
    device_t *d = handle;
    if (d == NULL || !d->open || baud == 0)
        return FT_INVALID_HANDLE;
    d->baud = baud;
    return FT_OK;
}

uint32_t FT_SetTimeouts(void *handle, uint32_t read_ms, uint32_t write_ms)
{
    device_t *d = handle;
    if (d == NULL || !d->open)
        return FT_INVALID_HANDLE;
    d->read_timeout = read_ms;
    return FT_OK;
}

uint32_t FT_SetDataCharacteristics(void *handle, uint8_t bits, uint8_t stop, uint8_t parity)
{
    device_t *d = handle;
    return d != NULL && d->open ? FT_OK : FT_INVALID_HANDLE;
}

uint32_t FT_Write(void *handle, void *buffer, uint32_t size, uint32_t *written)
{
    device_t *d = handle;
    long length;

    *written = 0;
    if (d == NULL || !d->open)
        return FT_INVALID_HANDLE;
    if (!plugged())
        return FT_IO_ERROR;
    wire_time(d, size);
    if (d->requested + size > sizeof d->request)
        d->requested = 0; /* overrun: the device drops what it had */
    memcpy(d->request + d->requested, buffer, size);
    d->requested += size;
    while (d->requested > 0) {
        length = frame_length(d->request, d->requested);
        if (length < 0 || length > (long)sizeof d->request) {
            d->requested = 0;
            break;
        }
        if (length == 0 || (size_t)length > d->requested)
            break;
        answer(d, d->request, (size_t)length);
        d->requested -= (size_t)length;
        memmove(d->request, d->request + length, d->requested);
    }
    *written = size;
    return FT_OK;
}

/* As the real driver, a read that times out returns FT_OK with fewer bytes than asked. */
uint32_t FT_Read(void *handle, void *buffer, uint32_t size, uint32_t *read)
{
    device_t *d = handle;
    size_t n;

    *read = 0;
    if (d == NULL || !d->open)
        return FT_INVALID_HANDLE;
    if (!plugged())
        return FT_IO_ERROR;
    n = d->replied - d->taken;
    if (n > size)
        n = size;
    wire_time(d, n);
    if (n < size)
        usleep(d->read_timeout * 1000u);
    memcpy(buffer, d->reply + d->taken, n);
    d->taken += n;
    *read = (uint32_t)n;
    return FT_OK;
}
