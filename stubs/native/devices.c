/* Stand-in for the instrument's native DLLs: the board's hardware layer
   \SDMemory\PRILATEC\RFM340-DLL.DLL (versions, RFID reader, power LED, backlight, USB printer), CoreDll.dll,
   Ntlmssp.dll and the FTDI D2XX driver (ftd2xx.dll). Loaded with LD_PRELOAD it also lets Mono's
   SerialPort open pseudo-terminals, which have no modem lines and no parity.
   Its files live in $INSTRUMENT_STUBS (default /SDMemory/PRILATEC/stubs):
   rfid-tag (id of the tag presented; writing the file presents it once), power-led, backlight,
   usb-printer.out, clock, ftdi-adapters (adapters plugged in, "serial description" a line),
   ftdi-SERIAL.out (bytes the program sent) and ftdi-SERIAL.in (bytes the adapter receives). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdio.h>
#include <string.h>
#include <stdlib.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/sysmacros.h>
#include <termios.h>
#include <unistd.h>

static char *path(char *p, const char *name)
{
    const char *d = getenv("INSTRUMENT_STUBS");
    snprintf(p, 512, "%s/%s", d && *d ? d : "/SDMemory/PRILATEC/stubs", name);
    return p;
}

static int put(const char *name, const char *mode, const void *buf, int len)
{
    char p[512];
    FILE *f = fopen(path(p, name), mode);
    if (!f) return 0;
    len = fwrite(buf, 1, len, f);
    fclose(f);
    return len;
}

static long filesize(const char *name)
{
    char p[512];
    struct stat s;
    return stat(path(p, name), &s) ? 0 : s.st_size;
}

/* board's hardware layer */
int Hardware_Open(void) { return 0; }

/* versions of the hardware layer, the OS build and the keypad: major, minor, release; 0 = done */
static int version(int *major, int *minor, int *release, int a, int b, int c)
{
    *major = a;
    *minor = b;
    *release = c;
    return 0;
}

int Version(int *major, int *minor, int *release) { return version(major, minor, release, 1, 4, 2); }
int OSBuild(int *major, int *minor, int *release) { return version(major, minor, release, 6, 0, 3); }
int KeyBuild(int *major, int *minor, int *release) { return version(major, minor, release, 2, 1, 0); }

int RFID_Open(void) { return 0; }

static struct timespec tagread;

int RFID_Status(void)
{
    char p[512];
    struct stat s;
    return !stat(path(p, "rfid-tag"), &s) && s.st_size > 0 &&
           (s.st_mtim.tv_sec != tagread.tv_sec || s.st_mtim.tv_nsec != tagread.tv_nsec);
}

/* STX, 12 characters of the tag (the id in 1-10), CR, LF, ETX */
int RFID_Read(int length, unsigned char *data)
{
    char p[512], id[64] = "";
    unsigned char b[16] = {2, [13] = 13, 10, 3};
    struct stat s;
    FILE *f;
    if (stat(path(p, "rfid-tag"), &s) || !(f = fopen(p, "r"))) return 0;
    tagread = s.st_mtim;
    if (!fgets(id, sizeof id, f)) id[0] = 0;
    fclose(f);
    id[strcspn(id, "\r\n")] = 0;
    memset(b + 1, '0', 12);
    memcpy(b + 1, id, strlen(id) < 12 ? strlen(id) : 12);
    if (length > 16) length = 16;
    memcpy(data, b, length);
    return length;
}

int Power_LED(int state)
{
    char t[16];
    return put("power-led", "w", t, snprintf(t, sizeof t, "%d\n", state)) > 0;
}

int BackLight(int value)
{
    char t[16];
    return put("backlight", "w", t, snprintf(t, sizeof t, "%d\n", value)) > 0;
}

int USB_Printer_Print(int length, unsigned char *buffer)
{
    return length > 0 ? put("usb-printer.out", "a", buffer, length) : 0;
}

/* CoreDll.dll: the host clock is left alone; the time asked for is written to the file clock */
typedef struct { unsigned short year, month, dayofweek, day, hour, minute, second, ms; } SYSTEMTIME;

static int settime(const SYSTEMTIME *t, const char *zone)
{
    char s[64];
    return put("clock", "w", s, snprintf(s, sizeof s, "%04d-%02d-%02d %02d:%02d:%02d %s\n", t->year,
               t->month, t->day, t->hour, t->minute, t->second, zone)) > 0;
}

int SetSystemTime(const SYSTEMTIME *t) { return settime(t, "UTC"); }
int SetLocalTime(const SYSTEMTIME *t) { return settime(t, "local"); }
int keybd_event(unsigned char vk, unsigned char scan, int flags, int extra) { return 1; }
void mouse_event(long flags, long dx, long dy, long buttons, long extra) {}

/* Ntlmssp.dll */
int NTLMSetUserInfo(const char *user, const char *password) { return 1; }
int NTLMDeleteUser(const char *user) { return 1; }

/* FTDI D2XX */
enum { FT_OK, FT_INVALID_HANDLE, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR };
typedef struct { char serial[16], desc[64]; } adapter;
/* timeout: the read timeout in ms that FT_SetTimeouts set, 0 (as opened) waiting without end */
static struct { char serial[16]; long pos; unsigned timeout; } handles[8];

static int adapters(adapter *a)
{
    char p[512], line[128];
    int n = 0;
    FILE *f = fopen(path(p, "ftdi-adapters"), "r");
    if (!f) return 0;
    while (n < 8 && fgets(line, sizeof line, f))
        if (line[0] != '#' && sscanf(line, "%15s %63[^\r\n]", a[n].serial, a[n].desc) == 2) n++;
    fclose(f);
    return n;
}

/* slot of an open handle whose adapter is still plugged in, else -1 */
static int slot(void *h)
{
    adapter a[8];
    long i = (long)h - 1, n = adapters(a);
    if (i < 0 || i > 7 || !handles[i].serial[0]) return -1;
    while (n--)
        if (!strcmp(a[n].serial, handles[i].serial)) return i;
    return -1;
}

static char *io(char *name, int i, const char *ext)
{
    snprintf(name, 64, "ftdi-%s.%s", handles[i].serial, ext);
    return name;
}

int FT_ListDevices(void *arg1, void *arg2, unsigned flags)
{
    adapter a[8];
    int n = adapters(a);
    unsigned long i = (unsigned long)arg1;
    if (flags & 0x80000000u) {
        *(unsigned *)arg1 = n;
        return FT_OK;
    }
    if (!(flags & 0x40000000u) || i >= n) return FT_DEVICE_NOT_FOUND;
    strcpy(arg2, flags & 2 ? a[i].desc : a[i].serial);
    return FT_OK;
}

int FT_Open(int device, void **handle)
{
    adapter a[8];
    char name[64];
    int i = 0;
    if (device < 0 || device >= adapters(a)) return FT_DEVICE_NOT_FOUND;
    while (i < 8 && handles[i].serial[0]) i++;
    if (i == 8) return FT_DEVICE_NOT_OPENED;
    strcpy(handles[i].serial, a[device].serial);
    handles[i].pos = filesize(io(name, i, "in"));
    handles[i].timeout = 0;
    *handle = (void *)(long)(i + 1);
    return FT_OK;
}

int FT_Close(void *h)
{
    long i = (long)h - 1;
    if (i < 0 || i > 7 || !handles[i].serial[0]) return FT_INVALID_HANDLE;
    handles[i].serial[0] = 0;
    return FT_OK;
}

int FT_Write(void *h, const void *buffer, unsigned length, unsigned *written)
{
    char name[64];
    int i = slot(h);
    if (i < 0) return FT_IO_ERROR;
    *written = length ? put(io(name, i, "out"), "a", buffer, length) : 0;
    return *written == length ? FT_OK : FT_IO_ERROR;
}

int FT_GetQueueStatus(void *h, unsigned *rx)
{
    char name[64];
    long size;
    int i = slot(h);
    if (i < 0) return FT_IO_ERROR;
    size = filesize(io(name, i, "in"));
    *rx = size > handles[i].pos ? size - handles[i].pos : 0;
    return FT_OK;
}

int FT_SetTimeouts(void *h, unsigned read, unsigned write)
{
    int i = slot(h);
    if (i < 0) return FT_IO_ERROR;
    handles[i].timeout = read;
    return FT_OK;
}

/* waits for the bytes asked for until the read timeout, then returns those that came */
int FT_Read(void *h, void *buffer, unsigned length, unsigned *got)
{
    char name[64], p[512];
    FILE *f;
    unsigned waited, n;
    int i = slot(h);
    *got = 0;
    if (i < 0) return FT_IO_ERROR;
    for (waited = 0;; waited += 10) {
        if ((f = fopen(path(p, io(name, i, "in")), "r"))) {
            fseek(f, handles[i].pos, SEEK_SET);
            n = fread((char *)buffer + *got, 1, length - *got, f);
            handles[i].pos += n;
            *got += n;
            fclose(f);
        }
        if (*got == length || (handles[i].timeout && waited >= handles[i].timeout)) return FT_OK;
        usleep(10000);
        if (slot(h) < 0) return FT_IO_ERROR;
    }
}

int FT_Purge(void *h, unsigned mask)
{
    char name[64];
    int i = slot(h);
    if (i < 0) return FT_IO_ERROR;
    if (mask & 1) handles[i].pos = filesize(io(name, i, "in"));
    return FT_OK;
}

/* line settings have nothing to set on a file */
int FT_SetBaudRate(void *h, unsigned baud) { return slot(h) < 0 ? FT_IO_ERROR : FT_OK; }
int FT_SetDataCharacteristics(void *h, unsigned char bits, unsigned char stop, unsigned char parity) { return FT_SetBaudRate(h, 0); }
int FT_SetFlowControl(void *h, unsigned short flow, unsigned char xon, unsigned char xoff) { return FT_SetBaudRate(h, 0); }
int FT_SetDtr(void *h) { return FT_SetBaudRate(h, 0); }
int FT_SetRts(void *h) { return FT_SetBaudRate(h, 0); }

/* Pseudo-terminals have no modem lines, which Mono's SerialPort sets when it opens a port, and keep
   8 bits without parity, which glibc's tcsetattr reports as a failure: here such settings succeed
   and read back as they were set. */
int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, ...);
    va_list ap;
    void *arg;
    int r;
    va_start(ap, request);
    arg = va_arg(ap, void *);
    va_end(ap);
    if (!real) real = dlsym(RTLD_NEXT, "ioctl");
    r = real(fd, request, arg);
    if (r < 0 && (request == TIOCMBIS || request == TIOCMBIC || request == TIOCMSET || request == TIOCMGET) && isatty(fd)) {
        if (request == TIOCMGET) *(int *)arg = TIOCM_DSR | TIOCM_CTS | TIOCM_CD;
        errno = 0;
        r = 0;
    }
    return r;
}

#define LINE (CSIZE | CSTOPB | PARENB | PARODD | CMSPAR)
static struct { dev_t dev; tcflag_t cflag; } ptys[16];

static int pty(int fd, dev_t *dev)
{
    struct stat s;
    if (fstat(fd, &s) || !S_ISCHR(s.st_mode) || major(s.st_rdev) < 136 || major(s.st_rdev) > 143) return -1;
    *dev = s.st_rdev;
    return minor(s.st_rdev) % 16;
}

int tcsetattr(int fd, int action, const struct termios *t)
{
    static int (*real)(int, int, const struct termios *);
    dev_t dev;
    int i = pty(fd, &dev), r;
    if (!real) real = dlsym(RTLD_NEXT, "tcsetattr");
    r = real(fd, action, t);
    if (i >= 0 && (r == 0 || errno == EINVAL)) {
        ptys[i].dev = dev;
        ptys[i].cflag = t->c_cflag & LINE;
        r = 0;
    }
    return r;
}

int tcgetattr(int fd, struct termios *t)
{
    static int (*real)(int, struct termios *);
    dev_t dev;
    int i = pty(fd, &dev), r;
    if (!real) real = dlsym(RTLD_NEXT, "tcgetattr");
    r = real(fd, t);
    if (!r && i >= 0 && ptys[i].dev == dev) t->c_cflag = (t->c_cflag & ~LINE) | ptys[i].cflag;
    return r;
}
