/* Stand-in for the MIDI input part of Windows' winmm.dll, so that Midi Watcher runs under Mono
 * where Windows DLLs are not to be had. It holds only the functions that the program declares,
 * under the same names.
 *
 * The input devices come from the environment variable WINMM_MIDI_INPUTS, a colon-separated list
 * of file paths: one device per path, named by the file's base name. Unset or empty means no
 * devices. After midiInStart a thread reads the device's file line by line (it may be a named
 * pipe, so messages can be written while the program runs); each line of one to three hex bytes
 * goes to the callback as MIM_DATA, the bytes packed lowest first into dwParam1 and the
 * milliseconds since midiInStart in dwParam2.
 *
 * Build: gcc -shared -fPIC -pthread -o stubs/libwinmm.so stubs/winmm.c
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_BADDEVICEID 2
#define MMSYSERR_INVALHANDLE 5
#define MMSYSERR_NOMEM 7
#define MIM_DATA 0x3C3

typedef void (*MidiInProc)(void *hMidiIn, unsigned int wMsg, uintptr_t dwInstance,
                           uintptr_t dwParam1, uintptr_t dwParam2);

typedef struct {
    unsigned short wMid;
    unsigned short wPid;
    unsigned int vDriverVersion;
    char szPname[32];
    unsigned int dwSupport;
} MIDIINCAPSA;

typedef struct {
    char *path;
    MidiInProc callback;
    uintptr_t instance;
    int started;
    int stop[2]; /* written to end the reader's wait */
    pthread_t reader;
    struct timespec startTime;
} Device;

/* The path of device id, newly allocated, or NULL when there is no such device. */
static char *device_path(unsigned int id)
{
    const char *list = getenv("WINMM_MIDI_INPUTS");
    unsigned int n = 0;
    while (list != NULL && *list != '\0') {
        size_t len = strcspn(list, ":");
        if (len > 0 && n++ == id)
            return strndup(list, len);
        list += len;
        if (*list == ':')
            list++;
    }
    return NULL;
}

unsigned int midiInGetNumDevs(void)
{
    unsigned int n = 0;
    char *path;
    while ((path = device_path(n)) != NULL) {
        free(path);
        n++;
    }
    return n;
}

unsigned int midiInGetDevCapsA(unsigned int uDeviceID, MIDIINCAPSA *pmic, unsigned int cbmic)
{
    MIDIINCAPSA caps;
    char *path = device_path(uDeviceID);
    if (path == NULL)
        return MMSYSERR_BADDEVICEID;
    const char *name = strrchr(path, '/');
    memset(&caps, 0, sizeof caps);
    strncpy(caps.szPname, name != NULL ? name + 1 : path, sizeof caps.szPname - 1);
    free(path);
    memcpy(pmic, &caps, cbmic < sizeof caps ? cbmic : sizeof caps);
    return MMSYSERR_NOERROR;
}

unsigned int midiInOpen(Device **phmi, unsigned int uDeviceID, uintptr_t dwCallback,
                        uintptr_t dwInstance, unsigned int fdwOpen)
{
    (void)fdwOpen; /* only CALLBACK_FUNCTION is served */
    char *path = device_path(uDeviceID);
    if (path == NULL)
        return MMSYSERR_BADDEVICEID;
    Device *d = calloc(1, sizeof *d);
    if (d == NULL) {
        free(path);
        return MMSYSERR_NOMEM;
    }
    d->path = path;
    d->callback = (MidiInProc)dwCallback;
    d->instance = dwInstance;
    *phmi = d;
    return MMSYSERR_NOERROR;
}

/* Sends one line of one to three hex bytes; other lines are skipped. */
static void deliver(Device *d, char *line)
{
    uintptr_t data = 0;
    int count = 0;
    char *end;
    for (;;) {
        while (*line == ' ' || *line == '\t' || *line == '\r')
            line++;
        if (*line == '\0')
            break;
        unsigned long b = strtoul(line, &end, 16);
        if (end == line || b > 0xFF || count == 3 || (*end != '\0' && strchr(" \t\r", *end) == NULL))
            return;
        data |= (uintptr_t)b << (8 * count++);
        line = end;
    }
    if (count == 0)
        return;
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    uintptr_t ms = (now.tv_sec - d->startTime.tv_sec) * 1000 + (now.tv_nsec - d->startTime.tv_nsec) / 1000000;
    d->callback(d, MIM_DATA, d->instance, data, ms);
}

static void *read_device(void *arg)
{
    Device *d = arg;
    char buf[1024];
    size_t used = 0;
    int fd = open(d->path, O_RDONLY | O_NONBLOCK);
    if (fd < 0)
        return NULL;
    /* A pipe is held open for writing too, so that it never ends between writers. */
    struct stat st;
    int keep = fstat(fd, &st) == 0 && S_ISFIFO(st.st_mode) ? open(d->path, O_WRONLY | O_NONBLOCK) : -1;
    struct pollfd fds[2] = {{fd, POLLIN, 0}, {d->stop[0], POLLIN, 0}};
    for (;;) {
        /* Mono's signals to the thread may cut a wait short. */
        if (poll(fds, 2, -1) < 0) {
            if (errno == EINTR)
                continue;
            break;
        }
        if (fds[1].revents != 0)
            break;
        ssize_t n = read(fd, buf + used, sizeof buf - 1 - used);
        if (n < 0 && (errno == EINTR || errno == EAGAIN))
            continue;
        if (n <= 0)
            break;
        used += n;
        buf[used] = '\0';
        char *line = buf, *nl;
        while ((nl = strchr(line, '\n')) != NULL) {
            *nl = '\0';
            deliver(d, line);
            line = nl + 1;
        }
        used -= line - buf;
        memmove(buf, line, used);
        if (used == sizeof buf - 1)
            used = 0; /* a line too long for any message */
    }
    if (keep >= 0)
        close(keep);
    close(fd);
    return NULL;
}

unsigned int midiInStart(Device *hmi)
{
    if (hmi == NULL)
        return MMSYSERR_INVALHANDLE;
    if (hmi->started)
        return MMSYSERR_NOERROR;
    if (pipe(hmi->stop) != 0)
        return MMSYSERR_NOMEM;
    clock_gettime(CLOCK_MONOTONIC, &hmi->startTime);
    if (pthread_create(&hmi->reader, NULL, read_device, hmi) != 0) {
        close(hmi->stop[0]);
        close(hmi->stop[1]);
        return MMSYSERR_NOMEM;
    }
    hmi->started = 1;
    return MMSYSERR_NOERROR;
}

unsigned int midiInStop(Device *hmi)
{
    if (hmi == NULL)
        return MMSYSERR_INVALHANDLE;
    if (hmi->started) {
        /* The reader wakes at once and ends; a message being delivered is finished first. */
        (void)!write(hmi->stop[1], "", 1);
        pthread_join(hmi->reader, NULL);
        close(hmi->stop[0]);
        close(hmi->stop[1]);
        hmi->started = 0;
    }
    return MMSYSERR_NOERROR;
}

unsigned int midiInClose(Device *hmi)
{
    if (hmi == NULL)
        return MMSYSERR_INVALHANDLE;
    midiInStop(hmi);
    free(hmi->path);
    free(hmi);
    return MMSYSERR_NOERROR;
}
