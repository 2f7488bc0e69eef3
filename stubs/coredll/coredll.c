/*
 * Stand-in for Windows CE's coredll (the operating system), for the device's driver behind
 * CreateFile("VAU1:"), and for the Bluetooth library btdrt. The build makes libcoredll.so of it
 * beside VarioLib.dll, and libbtdrt.so, which loads that same libcoredll.so, so that Bluetooth sees
 * the driver's state. It lets the library's own code run and computes its results from what it is
 * given; it does not rebuild the device. README.md lists its settings.
 *
 * - Driver: one store for every get/set ioctl pair (the setter is the getter plus one), the device's
 *   identity from VARIO_* settings, the message queues registered with ioctl 2, ioctl 4101 putting
 *   the event it is given into every registered queue, and what the device shows or sends out
 *   written as lines to the trace file that VARIO_TRACE names.
 * - System: message queues, named events, a clock and time zone of its own (an offset from the
 *   machine's clock), CeRunAppAtTime, device power, shell notifications for the folder VARIO_ROOT,
 *   port arrival and removal from the folder VARIO_PORTS, and FindWindow, SendMessage and
 *   PostMessage through the window scheme of the WindowsCE.Forms stand-in (a window is a UDP port on
 *   127.0.0.1, with a file named by that port holding its title).
 * - Bluetooth: the devices in range from VARIO_BT_DEVICES ("address=name=PIN;..."), found by an
 *   inquiry and named by a name query, pairing when the PIN matches; while the stack is down (the
 *   Bluetooth power off) each of these answers ERROR_SERVICE_NOT_ACTIVE.
 * Handles are small integers, and blocks handed over by pointer lie below 2 GB, as on the device.
 */
#define _GNU_SOURCE
#include <arpa/inet.h>
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <netinet/in.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>

typedef int BOOL;
typedef uint16_t WCHAR;
typedef intptr_t HANDLE;

#define EXPORT __attribute__((visibility("default")))
#define INVALID_HANDLE ((HANDLE)-1)
#define EVENT_SIZE 148
#define QUEUE_LENGTH 64
#define TZI_SIZE 172

/* Event ids (DRV_EVENT_ID) and the payload values that the stand-in sends itself. */
enum { EVID_BRAILLE_KEYS = 3, EVID_POWER = 7, EVID_BT = 8, EVID_BRL_EMU = 9, EVID_LOCK_SWITCH_KEY = 11,
       EVID_MODE_SWITCH_KEY = 12, EVID_SYSTEM_NOTIFICATION = 15, EVID_BT_HID_SIM_MSG = 19 };
enum { ACTION_SUSPEND = 1, ACTION_SHUTDOWN = 2, ACTION_RESTART = 3 };
enum { BRL_STARTED, BRL_STOPPED, BRL_CH_CONNECTED, BRL_CH_DISCONNECTED, BRL_CH_CHANGED };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;

static int64_t now_ms(void)
{
    struct timeval tv;
    gettimeofday(&tv, NULL);
    return (int64_t)tv.tv_sec * 1000 + tv.tv_usec / 1000;
}

static int tick_count(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (int)(ts.tv_sec * 1000 + ts.tv_nsec / 1000000);
}

static void wide_to_ascii(const WCHAR *w, char *out, size_t size)
{
    size_t i = 0;
    for (; w && w[i] && i + 1 < size; i++)
        out[i] = (char)w[i];
    out[i] = 0;
}

/* ---------------------------------------------------------------- trace */

static pthread_mutex_t trace_lock = PTHREAD_MUTEX_INITIALIZER;

static void trace(const char *fmt, ...)
{
    const char *path = getenv("VARIO_TRACE");
    if (!path || !*path)
        return;
    pthread_mutex_lock(&trace_lock);
    FILE *f = fopen(path, "a");
    if (f) {
        va_list ap;
        va_start(ap, fmt);
        vfprintf(f, fmt, ap);
        va_end(ap);
        fputc('\n', f);
        fclose(f);
    }
    pthread_mutex_unlock(&trace_lock);
}

/* ---------------------------------------------------------------- memory below 2 GB */

static void *low_alloc(size_t size)
{
    size_t total = size + 16;
    unsigned char *p = mmap(NULL, total, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (p == MAP_FAILED)
        return NULL;
    memcpy(p, &total, sizeof total);
    return p + 16;
}

static void low_free(void *block)
{
    size_t total;
    unsigned char *p = (unsigned char *)block - 16;
    memcpy(&total, p, sizeof total);
    munmap(p, total);
}

/* The stand-in's own threads run until the process ends, so the library must stay loaded even when
 * the runtime lets go of it on its way out. */
static void pin_library_once(void)
{
    Dl_info self;
    if (dladdr((void *)pin_library_once, &self) && self.dli_fname)
        dlopen(self.dli_fname, RTLD_NOW | RTLD_NODELETE);
}

static void start_thread(void *(*loop)(void *))
{
    static pthread_once_t once = PTHREAD_ONCE_INIT;
    pthread_t th;
    pthread_once(&once, pin_library_once);
    pthread_create(&th, NULL, loop, NULL);
}

/* ---------------------------------------------------------------- handles */

enum { H_FREE, H_QUEUE, H_EVENT };

typedef struct {
    unsigned char msgs[QUEUE_LENGTH][EVENT_SIZE];
    int sizes[QUEUE_LENGTH];
    int head, count, closed, registered, max_msgs;
} queue_t;

typedef struct event_t {
    char name[64];
    int manual, signaled, refs;
    struct event_t *next;
} event_t;

#define MAX_HANDLES 256
static struct { int type; void *obj; } handles[MAX_HANDLES];
static event_t *named_events;

static HANDLE new_handle(int type, void *obj)
{
    for (int i = 1; i < MAX_HANDLES; i++)
        if (handles[i].type == H_FREE) {
            handles[i].type = type;
            handles[i].obj = obj;
            return i;
        }
    return 0;
}

static void *handle_obj(HANDLE h, int type)
{
    if (h <= 0 || h >= MAX_HANDLES || handles[h].type != type)
        return NULL;
    return handles[h].obj;
}

static event_t *find_event(const char *name)
{
    for (event_t *e = named_events; e; e = e->next)
        if (strcmp(e->name, name) == 0)
            return e;
    return NULL;
}

/* Returns the named event, made when it does not exist (lock held). */
static event_t *named_event(const char *name, int manual, int initial)
{
    event_t *e = *name ? find_event(name) : NULL;
    if (e)
        return e;
    e = calloc(1, sizeof *e);
    snprintf(e->name, sizeof e->name, "%s", name);
    e->manual = manual;
    e->signaled = initial;
    if (*name) {
        e->next = named_events;
        named_events = e;
    }
    return e;
}

static void release_event(event_t *e)
{
    if (--e->refs > 0)
        return;
    for (event_t **p = &named_events; *p; p = &(*p)->next)
        if (*p == e) {
            *p = e->next;
            break;
        }
    free(e);
}

EXPORT HANDLE CreateEvent(void *attributes, BOOL manual, BOOL initial, const WCHAR *name)
{
    char ascii[64] = "";
    wide_to_ascii(name, ascii, sizeof ascii);
    pthread_mutex_lock(&lock);
    event_t *e = named_event(ascii, manual, initial);
    e->refs++;
    HANDLE h = new_handle(H_EVENT, e);
    pthread_mutex_unlock(&lock);
    return h;
}

EXPORT HANDLE OpenEvent(int access, BOOL inherit, const WCHAR *name)
{
    char ascii[64] = "";
    wide_to_ascii(name, ascii, sizeof ascii);
    pthread_mutex_lock(&lock);
    event_t *e = find_event(ascii);
    HANDLE h = 0;
    if (e) {
        e->refs++;
        h = new_handle(H_EVENT, e);
    }
    pthread_mutex_unlock(&lock);
    return h;
}

/* func: 1 pulse, 2 reset, 3 set. */
EXPORT BOOL EventModify(HANDLE h, int func)
{
    pthread_mutex_lock(&lock);
    event_t *e = handle_obj(h, H_EVENT);
    if (e) {
        e->signaled = func != 2;
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    return e != NULL;
}

EXPORT int WaitForSingleObject(HANDLE h, int timeout)
{
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += timeout / 1000;
    until.tv_nsec += (long)(timeout % 1000) * 1000000;
    if (until.tv_nsec >= 1000000000) {
        until.tv_sec++;
        until.tv_nsec -= 1000000000;
    }
    pthread_mutex_lock(&lock);
    event_t *e = handle_obj(h, H_EVENT);
    int result = -1; /* WAIT_FAILED */
    if (e) {
        result = 0; /* WAIT_OBJECT_0 */
        while (!e->signaled && result == 0) {
            if (timeout < 0)
                pthread_cond_wait(&changed, &lock);
            else if (pthread_cond_timedwait(&changed, &lock, &until) != 0)
                result = 258; /* WAIT_TIMEOUT */
        }
        if (result == 0 && !e->manual)
            e->signaled = 0;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

EXPORT BOOL CloseHandle(HANDLE h)
{
    pthread_mutex_lock(&lock);
    event_t *e = handle_obj(h, H_EVENT);
    if (e)
        release_event(e);
    if (h > 0 && h < MAX_HANDLES)
        handles[h].type = H_FREE;
    pthread_mutex_unlock(&lock);
    return 1;
}

/* ---------------------------------------------------------------- message queues */

typedef struct { int dwSize, dwFlags, dwMaxMessages, cbMaxMessage, bReadAccess; } MSGQUEUEOPTIONS;

EXPORT HANDLE CreateMsgQueue(const WCHAR *name, MSGQUEUEOPTIONS *options)
{
    queue_t *q = calloc(1, sizeof *q);
    q->max_msgs = options && options->dwMaxMessages > 0 && options->dwMaxMessages < QUEUE_LENGTH ? options->dwMaxMessages : QUEUE_LENGTH;
    pthread_mutex_lock(&lock);
    HANDLE h = new_handle(H_QUEUE, q);
    pthread_mutex_unlock(&lock);
    return h;
}

EXPORT BOOL ReadMsgQueue(HANDLE h, void *buffer, int size, int *read, int timeout, int *flags)
{
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += 1;
    pthread_mutex_lock(&lock);
    queue_t *q = handle_obj(h, H_QUEUE);
    BOOL ok = 0;
    if (q) {
        /* A wait ends after a second at the most, so that the runtime can end the process while a
         * reader waits; the reader reads again. */
        while (q->count == 0 && !q->closed && timeout != 0)
            if (pthread_cond_timedwait(&changed, &lock, &until) != 0)
                break;
        if (q->count > 0 && !q->closed) {
            int n = q->sizes[q->head] < size ? q->sizes[q->head] : size;
            memcpy(buffer, q->msgs[q->head], n);
            if (read)
                *read = n;
            q->head = (q->head + 1) % QUEUE_LENGTH;
            q->count--;
            ok = 1;
        }
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* A reader that is blocked in ReadMsgQueue returns FALSE; the queue's memory stays for it. */
EXPORT BOOL CloseMsgQueue(HANDLE h)
{
    pthread_mutex_lock(&lock);
    queue_t *q = handle_obj(h, H_QUEUE);
    if (q) {
        q->closed = 1;
        q->registered = 0;
        handles[h].type = H_FREE;
        pthread_cond_broadcast(&changed);
    }
    pthread_mutex_unlock(&lock);
    return q != NULL;
}

/* ---------------------------------------------------------------- driver store */

typedef struct { int code, size; unsigned char data[512]; } entry_t;
static entry_t store[256];
static int store_count;

static entry_t *store_find(int code)
{
    for (int i = 0; i < store_count; i++)
        if (store[i].code == code)
            return &store[i];
    return NULL;
}

static void store_set(int code, const void *data, int size)
{
    entry_t *e = store_find(code);
    if (!e && store_count < 256)
        e = &store[store_count++];
    if (!e)
        return;
    e->code = code;
    e->size = size < (int)sizeof e->data ? size : (int)sizeof e->data;
    memset(e->data, 0, sizeof e->data);
    memcpy(e->data, data, e->size);
}

/* Copies the stored value into out, zero-filled; returns 0 when nothing is stored. */
static int store_get(int code, void *out, int size)
{
    entry_t *e = store_find(code);
    memset(out, 0, size);
    if (!e)
        return 0;
    memcpy(out, e->data, e->size < size ? e->size : size);
    return 1;
}

static int store_int(int code, int fallback)
{
    int value = fallback;
    entry_t *e = store_find(code);
    if (e)
        memcpy(&value, e->data, sizeof value);
    return value;
}

static void store_set_int(int code, int value)
{
    store_set(code, &value, sizeof value);
}

/* ---------------------------------------------------------------- events to the queues */

/* BRLDISP_MODE_STATUS, from the channel events that the driver is given. */
static int brl_connected, brl_current;

/* Puts the event into every registered queue and keeps the device state that it changes. */
static void deliver(const void *event, int size)
{
    const int *ev = event;
    if (size > EVENT_SIZE)
        size = EVENT_SIZE;
    pthread_mutex_lock(&lock);
    if (size >= 12) {
        if (ev[0] == EVID_BRAILLE_KEYS) {
            unsigned char keys[9] = {0};
            memcpy(keys, &ev[2], 4);
            store_set(8, keys, sizeof keys);
        } else if (ev[0] == EVID_MODE_SWITCH_KEY) {
            store_set_int(2016, ev[2]);
        } else if (ev[0] == EVID_LOCK_SWITCH_KEY) {
            store_set_int(2017, ev[2]);
        } else if (ev[0] == EVID_BRL_EMU && size >= 24) {
            if (ev[2] == BRL_CH_CONNECTED)
                brl_connected |= ev[4];
            if (ev[2] == BRL_CH_DISCONNECTED)
                brl_connected &= ~ev[4];
            if (ev[2] == BRL_CH_CONNECTED || ev[2] == BRL_CH_CHANGED)
                brl_current = ev[4];
        }
    }
    for (int i = 1; i < MAX_HANDLES; i++) {
        queue_t *q = handle_obj(i, H_QUEUE);
        if (q && q->registered && q->count < q->max_msgs) {
            int tail = (q->head + q->count) % QUEUE_LENGTH;
            memset(q->msgs[tail], 0, EVENT_SIZE);
            memcpy(q->msgs[tail], event, size);
            q->sizes[tail] = EVENT_SIZE;
            q->count++;
        }
    }
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
}

/* Sends an event of the given id whose payload is the given Int32 values. */
static void send_event(int id, int count, ...)
{
    int ev[EVENT_SIZE / 4] = {0};
    va_list ap;
    ev[0] = id;
    ev[1] = tick_count();
    va_start(ap, count);
    for (int i = 0; i < count; i++)
        ev[2 + i] = va_arg(ap, int);
    va_end(ap);
    deliver(ev, EVENT_SIZE);
}

/* ---------------------------------------------------------------- settings */

static long setting(const char *name, long fallback)
{
    const char *s = getenv(name);
    return s && *s ? strtol(s, NULL, 0) : fallback;
}

/* Hex bytes, with any separators between them ("00:12:34"). */
static void setting_bytes(const char *name, const char *fallback, unsigned char *out, int size)
{
    const char *s = getenv(name);
    if (!s || !*s)
        s = fallback;
    memset(out, 0, size);
    for (int n = 0; *s && n < size;) {
        unsigned int byte;
        while (*s && !isxdigit((unsigned char)*s))
            s++;
        if (sscanf(s, "%2x", &byte) != 1)
            break;
        out[n++] = (unsigned char)byte;
        s += (isxdigit((unsigned char)s[1]) ? 2 : 1);
    }
}

static void setting_text(const char *name, const char *fallback, unsigned char *out, int size)
{
    const char *s = getenv(name);
    memset(out, 0, size);
    memcpy(out, s && *s ? s : fallback, strnlen(s && *s ? s : fallback, size));
}

/* ---------------------------------------------------------------- driver ioctls */

typedef struct {
    int drv_version;
    uint16_t boot_version;
    int os_version, os_crc, hw_type, hw_revision_cm, hw_revision_mb, pc_type, pc_fw_version;
    unsigned char cpu_id[8], boot_sd_cid[16], pcb_sn[8], device_sn[8], bluetooth_mac[8];
} device_info_t;

/* The serial number that ioctl 789 (device) or 791 (PCB) gives: a stored one, else the setting's. */
static void serial_number(int code, unsigned char *value)
{
    unsigned char stored[12];
    if (store_get(code, stored, sizeof stored))
        memcpy(value, stored + 4, 8);
    else if (code == 789)
        setting_text("VARIO_DEVICE_SN", "VU400001", value, 8);
    else
        setting_text("VARIO_PCB_SN", "PCB00001", value, 8);
}

static void device_info(device_info_t *info)
{
    long cells = setting("VARIO_MODEL", 40);
    memset(info, 0, sizeof *info);
    info->drv_version = (int)setting("VARIO_DRV_VERSION", 0x01020304);
    info->boot_version = (uint16_t)setting("VARIO_BOOT_VERSION", 0x0103);
    info->os_version = (int)setting("VARIO_OS_VERSION", 0x06000100);
    info->os_crc = (int)setting("VARIO_OS_CRC", 0x12345678);
    info->hw_type = cells == 20 ? 0 : cells == 32 ? 1 : cells == 40 ? 2 : -1;
    info->hw_revision_cm = (int)setting("VARIO_HW_REVISION_MODULE", 2);
    info->hw_revision_mb = (int)setting("VARIO_HW_REVISION_MAINBOARD", 3);
    info->pc_type = (int)setting("VARIO_PC_TYPE", 2);
    info->pc_fw_version = (int)setting("VARIO_FW_VERSION", 0x02050100);
    setting_bytes("VARIO_CPU_ID", "0102030405060708", info->cpu_id, 8);
    setting_bytes("VARIO_SD_CID", "00112233445566778899AABBCCDDEEFF", info->boot_sd_cid, 16);
    serial_number(791, info->pcb_sn);
    serial_number(789, info->device_sn);
    setting_bytes("VARIO_BT_MAC", "00:12:34:56:78:9A", info->bluetooth_mac, 8);
}

/* BATTERY_PARAMS from VARIO_BATTERY: Current, AverageCurrent, Capacity, Charge, Voltage, LifePercent,
 * ACConnected, Charging, BatteryEmpty, LastCycle, Calibrated, ActualCharge, ActualCapacity. */
static void battery(unsigned char *out, int size)
{
    const char *s = getenv("VARIO_BATTERY");
    char text[256];
    long v[13] = {0};
    unsigned char b[22] = {0};
    snprintf(text, sizeof text, "%s", s && *s ? s : "-250,-240,2600,1950,3900,75,0,0,0,0,1,1950,2600");
    char *p = strtok(text, ",");
    for (int i = 0; p && i < 13; i++, p = strtok(NULL, ","))
        v[i] = strtol(p, NULL, 0);
    for (int i = 0; i < 5; i++) {
        int16_t w = (int16_t)v[i];
        memcpy(b + 2 * i, &w, 2);
    }
    for (int i = 5; i < 11; i++)
        b[5 + i] = (unsigned char)v[i];
    int16_t charge = (int16_t)v[11], capacity = (int16_t)v[12];
    memcpy(b + 16, &charge, 2);
    memcpy(b + 18, &capacity, 2);
    memcpy(out, b, size < 22 ? size : 22);
}

/* BRAILLE_DATA: 40 cells, then 40 ANSI characters of text. Cells are shown as Unicode braille. */
static void braille_output(const unsigned char *data, int size, const char *mode)
{
    char line[40 * 3 + 64];
    int n = 0;
    for (int i = 0; i < 40 && i < size; i++) {
        line[n++] = (char)0xE2;
        line[n++] = (char)(0xA0 | (data[i] >> 6));
        line[n++] = (char)(0x80 | (data[i] & 0x3F));
    }
    line[n] = 0;
    char text[41] = "";
    if (size >= 80)
        memcpy(text, data + 40, 40);
    trace("braille %s: %s %s", mode, line, text);
}

static void power_action(int action, const char *name)
{
    send_event(EVID_POWER, 3, 0, action, 0);
    trace("power: %s", name);
}

static void bluetooth_power(int on)
{
    pthread_mutex_lock(&lock);
    int was = store_int(4104, 1);
    store_set_int(4104, on);
    pthread_mutex_unlock(&lock);
    if (was == on)
        return;
    trace("bluetooth: %s", on ? "on" : "off");
    send_event(EVID_BT, 1, on ? 400 : 401); /* BTE_STACK_UP, BTE_STACK_DOWN */
}

/* BRLDISP_MODE_DEV_MAP: a channel and the Bluetooth address mapped to it. */
typedef struct { int channel, swap; int64_t address; } dev_map_t;
static dev_map_t dev_maps[16];

static void get_dev_map(dev_map_t *query)
{
    for (int i = 0; i < 16; i++) {
        if (query->channel != 0 && dev_maps[i].channel == query->channel) {
            *query = dev_maps[i];
            return;
        }
        if (query->channel == 0 && dev_maps[i].address != 0 && dev_maps[i].address == query->address) {
            *query = dev_maps[i];
            return;
        }
    }
    query->address = query->channel != 0 ? 0 : query->address;
}

static void set_dev_map(const dev_map_t *map)
{
    int free_slot = -1;
    for (int i = 0; i < 16; i++) {
        if (dev_maps[i].channel == map->channel) {
            dev_maps[i] = *map;
            return;
        }
        if (dev_maps[i].channel == 0 && free_slot < 0)
            free_slot = i;
    }
    if (free_slot >= 0)
        dev_maps[free_slot] = *map;
}

static void start_watcher(void);

/* The driver's handle lies outside the table of the other handles. */
#define DRIVER_HANDLE MAX_HANDLES
static int driver_open;

EXPORT HANDLE CreateFile(const WCHAR *name, int access, int share, void *security, int creation, int flags, HANDLE templ)
{
    char ascii[32];
    wide_to_ascii(name, ascii, sizeof ascii);
    if (strcmp(ascii, "VAU1:") != 0)
        return INVALID_HANDLE;
    driver_open = 1;
    start_watcher();
    return DRIVER_HANDLE;
}

EXPORT BOOL DeviceIoControl(HANDLE h, int code, void *in, int in_size, void *out, int out_size, int *returned, void *overlapped)
{
    const int *in_int = in;
    if (h != DRIVER_HANDLE || !driver_open)
        return 0;
    if (!in)
        in_size = 0;
    if (!out)
        out_size = 0;
    switch (code) {
    case 1: {
        device_info_t info;
        device_info(&info);
        memcpy(out, &info, out_size < (int)sizeof info ? out_size : (int)sizeof info);
        return 1;
    }
    case 2: { /* REGISTER_IO_PARAMS: the queue's handle first */
        intptr_t queue = 0;
        memcpy(&queue, in, sizeof queue);
        pthread_mutex_lock(&lock);
        queue_t *q = handle_obj(queue, H_QUEUE);
        if (q)
            q->registered = 1;
        pthread_mutex_unlock(&lock);
        return q != NULL;
    }
    case 3:
        pthread_mutex_lock(&lock);
        for (int i = 1; i < MAX_HANDLES; i++) {
            queue_t *q = handle_obj(i, H_QUEUE);
            if (q)
                q->registered = 0;
        }
        pthread_mutex_unlock(&lock);
        return 1;
    case 16: { /* KEY_MAP, kept per category; the category comes in the output buffer */
        int category;
        memcpy(&category, out, sizeof category);
        pthread_mutex_lock(&lock);
        if (!store_get(16 + (category << 16), out, out_size)) {
            int *map = out;
            map[0] = category;
            map[1] = 64;
            for (int i = 0; i < 64 && 8 + 4 * i + 4 <= out_size; i++)
                map[2 + i] = i;
        }
        pthread_mutex_unlock(&lock);
        return 1;
    }
    case 17:
        pthread_mutex_lock(&lock);
        store_set(16 + (in_int[0] << 16), in, in_size);
        pthread_mutex_unlock(&lock);
        return 1;
    case 1040:
    case 1056:
        braille_output(in, in_size, code == 1040 ? "sync" : "async");
        return 1;
    case 1026:
        trace("display: %s", in_int[0] ? "on" : "off");
        break;
    case 1791:
        trace("motor: %s", in_int[0] ? "on" : "off");
        break;
    case 2049:
        battery(out, out_size);
        return 1;
    case 2305: /* BRLDISP_MODE_SETUP: protocols, channel, shortcut keys */
        trace("brldisp: start channel %d", in_int[3]);
        send_event(EVID_BRL_EMU, 4, BRL_STARTED, 0, in_int[3], 0);
        break;
    case 2306:
        trace("brldisp: stop");
        send_event(EVID_BRL_EMU, 4, BRL_STOPPED, 0, 0, 0);
        return 1;
    case 2307: { /* BRLDISP_MODE_STATUS: connected channels, current channel */
        pthread_mutex_lock(&lock);
        int status[2] = {brl_connected, brl_current};
        pthread_mutex_unlock(&lock);
        memcpy(out, status, out_size < 8 ? out_size : 8);
        return 1;
    }
    case 2309:
        pthread_mutex_lock(&lock);
        get_dev_map(out);
        pthread_mutex_unlock(&lock);
        return 1;
    case 2310:
        pthread_mutex_lock(&lock);
        set_dev_map(in);
        pthread_mutex_unlock(&lock);
        return 1;
    case 2311: { /* HID_KEY_PACKET: header, then the 8-byte report */
        const unsigned char *r = (const unsigned char *)in + 8;
        trace("hid report: %02x %02x %02x %02x %02x %02x %02x %02x", r[0], r[1], r[2], r[3], r[4], r[5], r[6], r[7]);
        return 1;
    }
    case 2313: /* HID_CMD: header, then 1 to open the connection or 0 to close it */
        trace("hid: %s", in_int[2] ? "connect" : "disconnect");
        if (in_int[2])
            send_event(EVID_BT_HID_SIM_MSG, 1, 0); /* CONNECTING */
        return 1;
    case 4097:
        power_action(ACTION_SHUTDOWN, "shutdown");
        return 1;
    case 4098:
        power_action(ACTION_RESTART, "restart");
        return 1;
    case 4099:
        power_action(ACTION_RESTART, "restart in recovery mode");
        return 1;
    case 4101: /* an event, header and payload, as the hardware would send it */
        if (in_size >= 12 && in_int[0] == EVID_BRAILLE_KEYS)
            trace("keys: %08x", (unsigned)in_int[2]);
        deliver(in, in_size);
        return 1;
    case 4105:
        bluetooth_power(in_int[0] != 0);
        return 1;
    }
    /* Every other ioctl: a setter stores its input under its getter, and a getter returns what was
     * stored, or the device's default. */
    pthread_mutex_lock(&lock);
    if (in_size > 0)
        store_set(code - 1, in, in_size);
    if (out_size > 0 && !store_get(code, out, out_size)) {
        int fallback = 0;
        unsigned char serial[12] = {12};
        switch (code) {
        case 18: fallback = 1; break;      /* thumb keys: Normal */
        case 4104: fallback = 1; break;    /* Bluetooth on */
        case 4113: fallback = 30; break;   /* key debounce time, ms */
        case 789:
        case 791:
            serial_number(code, serial + 4);
            memcpy(out, serial, out_size < 12 ? out_size : 12);
            break;
        }
        if (fallback && out_size >= 4)
            memcpy(out, &fallback, 4);
    }
    pthread_mutex_unlock(&lock);
    return 1;
}

/* ---------------------------------------------------------------- system power */

EXPORT int SetSystemPowerState(const WCHAR *state, int flags, int options)
{
    /* POWER_STATE_SUSPEND: as on the device, the call returns once it has slept (a second) and woken. */
    if (flags & 0x200000) {
        power_action(ACTION_SUSPEND, "suspend");
        sleep(1);
        trace("power: wake-up");
        send_event(EVID_SYSTEM_NOTIFICATION, 2, 11, 1); /* NOTIFICATION_EVENT_WAKEUP, PowerSwitch */
    }
    return 0;
}

typedef struct { char name[64]; int state; } device_power_t;
static device_power_t device_powers[32];

EXPORT int GetDevicePower(const WCHAR *device, int flags, int *state)
{
    char name[64];
    wide_to_ascii(device, name, sizeof name);
    pthread_mutex_lock(&lock);
    *state = 0; /* FULL_ON */
    for (int i = 0; i < 32; i++)
        if (strcmp(device_powers[i].name, name) == 0)
            *state = device_powers[i].state;
    pthread_mutex_unlock(&lock);
    return 0;
}

EXPORT int SetDevicePower(const WCHAR *device, int flags, int state)
{
    char name[64];
    wide_to_ascii(device, name, sizeof name);
    pthread_mutex_lock(&lock);
    int slot = -1;
    for (int i = 0; i < 32 && slot < 0; i++)
        if (strcmp(device_powers[i].name, name) == 0 || device_powers[i].name[0] == 0)
            slot = i;
    if (slot >= 0) {
        snprintf(device_powers[slot].name, 64, "%s", name);
        device_powers[slot].state = state;
    }
    pthread_mutex_unlock(&lock);
    trace("device power: %s D%d", name, state);
    return 0;
}

/* ---------------------------------------------------------------- clock and time zone */

typedef struct { int16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;

static int64_t clock_offset;            /* this clock less the machine's, ms */
static unsigned char tzi[TZI_SIZE];
static int tzi_set;

/* Minutes that UTC is ahead of local time: Bias + StandardBias. */
static int bias_minutes(void)
{
    if (!tzi_set) {
        time_t t = time(NULL);
        struct tm local;
        localtime_r(&t, &local);
        int bias = (int)(-local.tm_gmtoff / 60);
        memcpy(tzi, &bias, 4);
        for (int i = 0; tzname[0][i] && i < 31; i++)
            tzi[4 + 2 * i] = (unsigned char)tzname[0][i];
        tzi_set = 1;
    }
    int bias, standard;
    memcpy(&bias, tzi, 4);
    memcpy(&standard, tzi + 84, 4);
    return bias + standard;
}

static int64_t systime_to_ms(const SYSTEMTIME *st)
{
    struct tm tm = {0};
    tm.tm_year = st->wYear - 1900;
    tm.tm_mon = st->wMonth - 1;
    tm.tm_mday = st->wDay;
    tm.tm_hour = st->wHour;
    tm.tm_min = st->wMinute;
    tm.tm_sec = st->wSecond;
    return (int64_t)timegm(&tm) * 1000 + st->wMilliseconds;
}

static void ms_to_systime(int64_t ms, SYSTEMTIME *st)
{
    time_t t = (time_t)(ms / 1000);
    struct tm tm;
    gmtime_r(&t, &tm);
    st->wYear = (int16_t)(tm.tm_year + 1900);
    st->wMonth = (int16_t)(tm.tm_mon + 1);
    st->wDayOfWeek = (int16_t)tm.tm_wday;
    st->wDay = (int16_t)tm.tm_mday;
    st->wHour = (int16_t)tm.tm_hour;
    st->wMinute = (int16_t)tm.tm_min;
    st->wSecond = (int16_t)tm.tm_sec;
    st->wMilliseconds = (int16_t)(ms % 1000);
}

static int64_t local_now(void)
{
    return now_ms() + clock_offset - (int64_t)bias_minutes() * 60000;
}

EXPORT void GetSystemTime(SYSTEMTIME *st)
{
    ms_to_systime(now_ms() + clock_offset, st);
}

EXPORT BOOL SetSystemTime(const SYSTEMTIME *st)
{
    clock_offset = systime_to_ms(st) - now_ms();
    return 1;
}

EXPORT void GetLocalTime(SYSTEMTIME *st)
{
    ms_to_systime(local_now(), st);
}

EXPORT BOOL SetLocalTime(const SYSTEMTIME *st)
{
    clock_offset = systime_to_ms(st) + (int64_t)bias_minutes() * 60000 - now_ms();
    return 1;
}

EXPORT int GetTimeZoneInformation(unsigned char *out)
{
    bias_minutes();
    memcpy(out, tzi, TZI_SIZE);
    return 1; /* TIME_ZONE_ID_STANDARD */
}

EXPORT BOOL SetTimeZoneInformation(const unsigned char *in)
{
    memcpy(tzi, in, TZI_SIZE);
    tzi_set = 1;
    return 1;
}

/* Alarms: at its local time the named event is set. */
typedef struct { char name[64]; int64_t due; } alarm_t;
static alarm_t alarms[16];
static int alarm_thread_started;

static void *alarm_loop(void *arg)
{
    for (;;) {
        usleep(20000);
        pthread_mutex_lock(&lock);
        for (int i = 0; i < 16; i++)
            if (alarms[i].name[0] && local_now() >= alarms[i].due) {
                event_t *e = named_event(alarms[i].name, 0, 0);
                if (e->refs == 0)
                    e->refs = 1; /* kept for the waiter that opens it later */
                e->signaled = 1;
                alarms[i].name[0] = 0;
                pthread_cond_broadcast(&changed);
            }
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

EXPORT BOOL CeRunAppAtTime(const WCHAR *app, const SYSTEMTIME *st)
{
    static const char prefix[] = "\\\\.\\Notifications\\NamedEvents\\";
    char name[128];
    wide_to_ascii(app, name, sizeof name);
    const char *event = strncmp(name, prefix, sizeof prefix - 1) == 0 ? name + sizeof prefix - 1 : name;
    int64_t due = systime_to_ms(st);
    pthread_mutex_lock(&lock);
    int slot = -1;
    for (int i = 0; i < 16; i++)
        if (strcmp(alarms[i].name, event) == 0 || (slot < 0 && alarms[i].name[0] == 0))
            slot = i;
    if (slot >= 0) {
        alarms[slot].name[0] = 0;
        if (due > local_now()) {
            snprintf(alarms[slot].name, 64, "%s", event);
            alarms[slot].due = due;
        }
    }
    if (!alarm_thread_started) {
        alarm_thread_started = 1;
        start_thread(alarm_loop);
    }
    pthread_mutex_unlock(&lock);
    return slot >= 0;
}

/* ---------------------------------------------------------------- windows */

static void window_folder(char *out, size_t size)
{
    const char *tmp = getenv("TMPDIR");
    snprintf(out, size, "%s/wince-windows", tmp && *tmp ? tmp : "/tmp");
}

/* One datagram to the window at 127.0.0.1:port: msg, wParam, lParam, payload kind, payload. */
static void post_window(int port, int msg, int64_t wparam, int64_t lparam, int kind, const void *payload, int size)
{
    static int sock = -1;
    unsigned char data[1024];
    if (size > (int)sizeof data - 24)
        size = sizeof data - 24;
    memcpy(data, &msg, 4);
    memcpy(data + 4, &wparam, 8);
    memcpy(data + 12, &lparam, 8);
    memcpy(data + 20, &kind, 4);
    if (size > 0)
        memcpy(data + 24, payload, size);
    struct sockaddr_in to = {0};
    to.sin_family = AF_INET;
    to.sin_port = htons((uint16_t)port);
    to.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    pthread_mutex_lock(&lock);
    if (sock < 0)
        sock = socket(AF_INET, SOCK_DGRAM, 0);
    sendto(sock, data, 24 + (size > 0 ? size : 0), 0, (struct sockaddr *)&to, sizeof to);
    pthread_mutex_unlock(&lock);
}

EXPORT HANDLE FindWindow(const char *class_name, const char *title)
{
    char folder[512], path[600], text[512];
    window_folder(folder, sizeof folder);
    DIR *dir = opendir(folder);
    HANDLE found = 0;
    struct dirent *d;
    while (dir && !found && (d = readdir(dir))) {
        snprintf(path, sizeof path, "%s/%s", folder, d->d_name);
        FILE *f = fopen(path, "r");
        if (!f)
            continue;
        size_t n = fread(text, 1, sizeof text - 1, f);
        fclose(f);
        text[n] = 0;
        if (title && strcmp(text, title) == 0)
            found = atoi(d->d_name);
    }
    if (dir)
        closedir(dir);
    return found;
}

/* WM_SETTEXT carries the ANSI text; any other message its lParam as it is. */
EXPORT HANDLE SendMessage(HANDLE hwnd, int msg, int wparam, const char *lparam)
{
    if (msg == 0x0C)
        post_window((int)hwnd, msg, wparam, 0, 1, lparam, lparam ? (int)strlen(lparam) : 0);
    else
        post_window((int)hwnd, msg, wparam, (intptr_t)lparam, 0, NULL, 0);
    return 0;
}

EXPORT BOOL PostMessage(HANDLE hwnd, int msg, int wparam, int lparam)
{
    post_window((int)hwnd, msg, wparam, lparam, 0, NULL, 0);
    return 1;
}

static void broadcast(int msg, int64_t wparam, int64_t lparam)
{
    char folder[512];
    window_folder(folder, sizeof folder);
    DIR *dir = opendir(folder);
    struct dirent *d;
    while (dir && (d = readdir(dir)))
        if (atoi(d->d_name) > 0)
            post_window(atoi(d->d_name), msg, wparam, lparam, 0, NULL, 0);
    if (dir)
        closedir(dir);
}

/* ---------------------------------------------------------------- shell notifications and ports */

typedef struct { int dwEventMask; const WCHAR *pszWatchDir; int fRecursive; } SHCHANGENOTIFYENTRY;
static struct { HANDLE hwnd; int mask; } watchers[16];

EXPORT BOOL SHChangeNotifyRegister(HANDLE hwnd, const SHCHANGENOTIFYENTRY *entry)
{
    pthread_mutex_lock(&lock);
    for (int i = 0; i < 16; i++)
        if (watchers[i].hwnd == 0) {
            watchers[i].hwnd = hwnd;
            watchers[i].mask = entry->dwEventMask;
            break;
        }
    pthread_mutex_unlock(&lock);
    start_watcher();
    return 1;
}

EXPORT BOOL SHChangeNotifyDeregister(HANDLE hwnd)
{
    pthread_mutex_lock(&lock);
    for (int i = 0; i < 16; i++)
        if (watchers[i].hwnd == hwnd)
            watchers[i].hwnd = 0;
    pthread_mutex_unlock(&lock);
    return 1;
}

EXPORT void SHChangeNotifyFree(void *notify)
{
    low_free(notify);
}

/* FILECHANGENOTIFY: dwRefCount, then FILECHANGEINFO whose dwItem1 points to the folder's name. */
static void notify_folder(const char *name, int event)
{
    size_t len = strlen(name);
    for (int i = 0; i < 16; i++) {
        pthread_mutex_lock(&lock);
        HANDLE hwnd = watchers[i].mask & event ? watchers[i].hwnd : 0;
        pthread_mutex_unlock(&lock);
        if (!hwnd)
            continue;
        int32_t *block = low_alloc(40 + 2 * (len + 1));
        WCHAR *item = (WCHAR *)(block + 10);
        for (size_t c = 0; c <= len; c++)
            item[c] = (unsigned char)name[c];
        block[0] = 1;
        block[1] = 36;
        block[2] = event;
        block[4] = (int32_t)(intptr_t)item;
        post_window((int)hwnd, 0x8101, 0, (intptr_t)block, 0, NULL, 0);
    }
}

/* DEV_BROADCAST_PORT: size, type 3, reserved, then the UTF-16 name. It is broadcast to every
 * window, and stays, since any of them may read it. */
static void notify_port(const char *name, int arrival)
{
    size_t len = strlen(name);
    int32_t *block = low_alloc(12 + 2 * (len + 1));
    WCHAR *item = (WCHAR *)(block + 3);
    for (size_t c = 0; c <= len; c++)
        item[c] = (unsigned char)name[c];
    block[0] = (int32_t)(12 + 2 * (len + 1));
    block[1] = 3;
    broadcast(0x219, arrival ? 0x8000 : 0x8004, (intptr_t)block);
}

typedef struct { char names[64][256]; int count; } listing_t;

static void list_folder(const char *env, int folders, listing_t *out)
{
    const char *path = getenv(env);
    out->count = 0;
    DIR *dir = path && *path ? opendir(path) : NULL;
    struct dirent *d;
    while (dir && out->count < 64 && (d = readdir(dir)))
        if (d->d_name[0] != '.' && (d->d_type == DT_DIR) == folders)
            snprintf(out->names[out->count++], 256, "%s", d->d_name);
    if (dir)
        closedir(dir);
}

static int listed(const listing_t *l, const char *name)
{
    for (int i = 0; i < l->count; i++)
        if (strcmp(l->names[i], name) == 0)
            return 1;
    return 0;
}

/* Reports what was made or removed in a folder since the last look. */
static void compare(const listing_t *before, const listing_t *after, void (*report)(const char *, int), int made, int removed)
{
    for (int i = 0; i < after->count; i++)
        if (!listed(before, after->names[i]))
            report(after->names[i], made);
    for (int i = 0; i < before->count; i++)
        if (!listed(after, before->names[i]))
            report(before->names[i], removed);
}

static void *watch_loop(void *arg)
{
    static listing_t roots[2], ports[2];
    int cur = 0;
    list_folder("VARIO_ROOT", 1, &roots[0]);
    list_folder("VARIO_PORTS", 0, &ports[0]);
    for (;;) {
        usleep(100000);
        list_folder("VARIO_ROOT", 1, &roots[!cur]);
        list_folder("VARIO_PORTS", 0, &ports[!cur]);
        compare(&roots[cur], &roots[!cur], notify_folder, 8, 4); /* SHCNE_MKDIR, SHCNE_DELETE */
        compare(&ports[cur], &ports[!cur], notify_port, 1, 0);
        cur = !cur;
    }
    return NULL;
}

static void start_watch_loop(void)
{
    start_thread(watch_loop);
}

static void start_watcher(void)
{
    static pthread_once_t once = PTHREAD_ONCE_INIT;
    pthread_once(&once, start_watch_loop);
}

/* ---------------------------------------------------------------- Bluetooth (btdrt) */

#define ERROR_SERVICE_NOT_ACTIVE 1062

/* The stack is up while the Bluetooth power (ioctl 4104) is on. */
static int bluetooth_up(void)
{
    pthread_mutex_lock(&lock);
    int on = store_int(4104, 1);
    pthread_mutex_unlock(&lock);
    return on;
}

/* Finds a device in VARIO_BT_DEVICES ("address=name=PIN;..."): the one at *address, or with index
 * 0 or more the one at that place, whose address it gives back; name and pin may be NULL. */
static int bt_device(int64_t *address, int index, char *name, char *pin)
{
    const char *s = getenv("VARIO_BT_DEVICES");
    char list[1024], *save = NULL;
    int i = 0;
    snprintf(list, sizeof list, "%s", s ? s : "");
    for (char *dev = strtok_r(list, ";", &save); dev; dev = strtok_r(NULL, ";", &save)) {
        char *n = strchr(dev, '='), *p = n ? strchr(n + 1, '=') : NULL;
        if (!p || (index >= 0 ? i++ != index : strtoll(dev, NULL, 16) != *address))
            continue;
        *n = *p = 0;
        *address = strtoll(dev, NULL, 16);
        if (name)
            snprintf(name, 248, "%s", n + 1);
        if (pin)
            snprintf(pin, 17, "%s", p + 1);
        return 1;
    }
    return 0;
}

/* BthInquiryResult: the address, class of device, clock offset and page scan modes. */
typedef struct { int64_t address; unsigned int cod; unsigned short clock_offset; unsigned char modes[3]; } inquiry_result_t;

/* Finds the devices in range, as many as the list and max_responses (0: no limit) take. */
EXPORT int BthPerformInquiry(unsigned int lap, unsigned char length, unsigned char max_responses, unsigned int size,
                             unsigned int *found, inquiry_result_t *results)
{
    *found = 0;
    if (!bluetooth_up())
        return ERROR_SERVICE_NOT_ACTIVE;
    int64_t address;
    while (*found < size && (max_responses == 0 || *found < max_responses) && bt_device(&address, (int)*found, NULL, NULL)) {
        memset(&results[*found], 0, sizeof *results);
        results[(*found)++].address = address;
    }
    return 0;
}

EXPORT int BthRemoteNameQuery(const int64_t *address, unsigned int size, unsigned int *required, WCHAR *out)
{
    char name[248];
    int64_t found = *address;
    if (!bluetooth_up())
        return ERROR_SERVICE_NOT_ACTIVE;
    if (!bt_device(&found, -1, name, NULL))
        return 1168; /* ERROR_NOT_FOUND */
    size_t len = strlen(name);
    if (required)
        *required = (unsigned int)len + 1;
    for (size_t i = 0; i <= len && i < size; i++)
        out[i] = (unsigned char)name[i];
    return 0;
}

EXPORT int BthPairRequest(const int64_t *address, int pin_length, const unsigned char *pin)
{
    char expected[17];
    int64_t found = *address;
    if (!bluetooth_up())
        return ERROR_SERVICE_NOT_ACTIVE;
    int ok = bt_device(&found, -1, NULL, expected) && (int)strlen(expected) == pin_length && memcmp(expected, pin, pin_length) == 0;
    trace("bluetooth: pair %012llx %s", (unsigned long long)*address, ok ? "done" : "refused");
    return ok ? 0 : 1244; /* ERROR_NOT_AUTHENTICATED */
}
