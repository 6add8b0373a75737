/* Stand-in for the phone's OS library coredll.dll (Windows CE), for running here.
   Settings: coredll.ini beside this library (battery figures, special folders); the device's
   lasting state (clock offset, wake-up schedules, posted queue messages) lives in the folder
   COREDLL_STATE names, ~/.coredll when unset. Handles are small numbers of this process. */
#include "stubcommon.h"
#include <dirent.h>
#include <pthread.h>
#include <stddef.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

#define WAIT_TIMEOUT 0x102
#define WAIT_FAILED 0xFFFFFFFFu
#define INFINITE 0xFFFFFFFFu
#define EVENT_SET 3
#define EVENT_RESET 2
#define PBT_TRANSITION 1
#define SIPF_ON 1
#define CNT_TIME 2
#define MAX_PATH 260

typedef struct { uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;
typedef struct { uint32_t dwSize, dwFlags, dwMaxMessages, cbMaxMessage; int32_t bReadAccess; } MSGQUEUEOPTIONS;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { uint32_t cbSize, fdwFlags; RECT rcVisibleDesktop, rcSipRect; uint32_t dwImDataSize; void *pvImData; } SIPINFO;
typedef struct { int32_t x, y; } POINT;
typedef struct {
    uint8_t ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1;
    uint32_t BatteryLifeTime, BatteryFullLifeTime;
    uint8_t Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3;
    uint32_t BackupBatteryLifeTime, BackupBatteryFullLifeTime, BatteryVoltage;
    int32_t BatteryCurrent, BatteryAverageCurrent;
    uint32_t BatteryAverageInterval, BatterymAHourConsumed, BatteryTemperature, BackupBatteryVoltage;
    uint8_t BatteryChemistry;
} SYSTEM_POWER_STATUS_EX2;
typedef struct {
    uint32_t dwSize, dwType, dwEvent;
    uint16_t *lpszApplication, *lpszArguments;
    SYSTEMTIME stStartTime, stEndTime;
} CE_NOTIFICATION_TRIGGER;
typedef struct { int32_t hNotification; uint32_t dwStatus; CE_NOTIFICATION_TRIGGER *pcent; void *pceun; } CE_NOTIFICATION_INFO_HEADER;

/* ---- state folder ---- */
static char *state_path(const char *name, char *out, size_t n)
{
    const char *d = getenv("COREDLL_STATE");
    char def[4096];
    if (!d || !*d) {
        snprintf(def, sizeof def, "%s/.coredll", getenv("HOME") ? getenv("HOME") : "/tmp");
        d = def;
    }
    mkdir(d, 0755);
    snprintf(out, n, "%s/%s", d, name);
    return out;
}

/* ---- events and named message queues ---- */
typedef struct msg { struct msg *next; uint32_t len; unsigned char data[]; } msg;
typedef struct queue { struct queue *next; char name[256]; msg *head; } queue;
enum { FREE, EVENT, READQ, WRITEQ, NOTIFY };
typedef struct { int kind, manual, set; queue *q; uint32_t flags; } object;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static object objs[1024];
static queue *queues;

static int new_object(int kind, queue *q)
{
    for (int i = 0; i < 1024; i++)
        if (!objs[i].kind) { objs[i] = (object){ kind, 0, 0, q, 0 }; return i + 1; }
    return 0;
}

static object *get(int h) { return h > 0 && h <= 1024 && objs[h - 1].kind ? &objs[h - 1] : NULL; }

static void push(queue *q, const void *data, uint32_t len)
{
    msg *m = malloc(sizeof *m + len), **p = &q->head;
    m->next = NULL;
    m->len = len;
    memcpy(m->data, data, len);
    while (*p) p = &(*p)->next;
    *p = m;
}

/* Messages other programs posted into a named queue: files in <state>/queues/<name>, taken in
   name order (stubs/postmsg.sh writes them). */
static void take_posted(queue *q)
{
    char dir[4400], file[4700], buf[4096];
    struct dirent **e;
    if (!q->name[0]) return;
    snprintf(file, sizeof file, "queues/%s", q->name);
    int n = scandir(state_path(file, dir, sizeof dir), &e, NULL, alphasort);
    for (int i = 0; i < n; i++) {
        snprintf(file, sizeof file, "%s/%s", dir, e[i]->d_name);
        FILE *f = e[i]->d_name[0] != '.' ? fopen(file, "rb") : NULL;
        if (f) { push(q, buf, fread(buf, 1, sizeof buf, f)); fclose(f); unlink(file); }
        free(e[i]);
    }
    if (n >= 0) free(e);
}

int CreateEvent(int attributes, int manualReset, int initialState, const uint16_t *name)
{
    pthread_mutex_lock(&lock);
    int h = new_object(EVENT, NULL);
    if (h) { objs[h - 1].manual = manualReset; objs[h - 1].set = initialState; }
    pthread_mutex_unlock(&lock);
    return h;
}

int EventModify(int h, int func)
{
    pthread_mutex_lock(&lock);
    object *o = get(h);
    int ok = o && o->kind == EVENT;
    if (ok && func == EVENT_SET) o->set = 1;
    if (ok && func == EVENT_RESET) o->set = 0;
    pthread_mutex_unlock(&lock);
    return ok;
}

/* An event is signalled while set; a read queue while a message waits; a write queue always. */
uint32_t WaitForSingleObject(int h, uint32_t ms)
{
    struct timespec t0, t;
    clock_gettime(CLOCK_MONOTONIC, &t0);
    for (;;) {
        int r = -1;
        pthread_mutex_lock(&lock);
        object *o = get(h);
        if (o && o->kind == EVENT) { r = o->set; if (r && !o->manual) o->set = 0; }
        else if (o && o->kind == READQ) { take_posted(o->q); r = o->q->head != NULL; }
        else if (o) r = 1;
        pthread_mutex_unlock(&lock);
        if (r < 0) return WAIT_FAILED;
        if (r) return 0;
        clock_gettime(CLOCK_MONOTONIC, &t);
        if (ms != INFINITE && (t.tv_sec - t0.tv_sec) * 1000 + (t.tv_nsec - t0.tv_nsec) / 1000000 >= ms)
            return WAIT_TIMEOUT;
        usleep(10000);
    }
}

int CreateMsgQueue(const uint16_t *name, const MSGQUEUEOPTIONS *options)
{
    char n[256];
    queue *q;
    stub_utf8(name, n, sizeof n, 0);
    pthread_mutex_lock(&lock);
    for (q = queues; q && !(n[0] && !strcmp(q->name, n)); q = q->next);
    if (!q) {
        q = calloc(1, sizeof *q);
        strcpy(q->name, n);
        q->next = queues;
        queues = q;
        /* what was posted while nobody had the queue open is lost, as on the phone */
        take_posted(q);
        while (q->head) { msg *m = q->head; q->head = m->next; free(m); }
    }
    int h = new_object(options && options->bReadAccess ? READQ : WRITEQ, q);
    pthread_mutex_unlock(&lock);
    return h;
}

int ReadMsgQueue(int h, void *buffer, uint32_t size, uint32_t *read, uint32_t timeout, uint32_t *flags)
{
    msg *m = NULL;
    if (WaitForSingleObject(h, timeout)) return 0;
    pthread_mutex_lock(&lock);
    object *o = get(h);
    if (o && o->kind == READQ && (m = o->q->head)) o->q->head = m->next;
    pthread_mutex_unlock(&lock);
    if (!m) return 0;
    int ok = m->len <= size;
    if (ok) { memcpy(buffer, m->data, m->len); *read = m->len; *flags = 0; }
    free(m);
    return ok;
}

/* ---- power ---- */
static uint32_t power_flags = 0x10000;
static char power_name[64] = "on";
static const struct { uint32_t flag; const char *name; } power_states[] = {
    { 0x10000, "on" }, { 0x20000, "off" }, { 0x40000, "critical" }, { 0x80000, "boot" },
    { 0x100000, "idle" }, { 0x200000, "suspend" }, { 0x400000, "unattended" }, { 0x800000, "reset" } };

int RequestPowerNotifications(int queueHandle, uint32_t flags)
{
    pthread_mutex_lock(&lock);
    object *o = get(queueHandle);
    int h = o && (o->kind == READQ || o->kind == WRITEQ) ? new_object(NOTIFY, o->q) : 0;
    if (h) objs[h - 1].flags = flags;
    pthread_mutex_unlock(&lock);
    return h;
}

uint32_t GetSystemPowerState(uint16_t *name, uint32_t chars, uint32_t *flags)
{
    pthread_mutex_lock(&lock);
    if (name) stub_utf16(power_name, name, chars);
    if (flags) *flags = power_flags;
    pthread_mutex_unlock(&lock);
    return 0;
}

/* The new state goes to every queue that asked for PBT_TRANSITION, as a POWER_BROADCAST:
   Message, Flags, Length, then the state's name. */
uint32_t SetSystemPowerState(const uint16_t *state, uint32_t flags, uint32_t options)
{
    uint32_t pb[3 + 32] = { PBT_TRANSITION, flags, 0 };
    pthread_mutex_lock(&lock);
    if (state && *state) stub_utf8(state, power_name, sizeof power_name, 0);
    else
        for (size_t i = 0; i < sizeof power_states / sizeof *power_states; i++)
            if (flags & power_states[i].flag) { strcpy(power_name, power_states[i].name); break; }
    power_flags = flags;
    pb[2] = 2 * (stub_utf16(power_name, (uint16_t *)(pb + 3), 64) + 1);
    for (int i = 0; i < 1024; i++)
        if (objs[i].kind == NOTIFY && objs[i].flags & PBT_TRANSITION) push(objs[i].q, pb, 12 + pb[2]);
    pthread_mutex_unlock(&lock);
    return 0;
}

#define F(x) { #x, offsetof(SYSTEM_POWER_STATUS_EX2, x), sizeof(((SYSTEM_POWER_STATUS_EX2 *)0)->x) }
static const struct { const char *key; size_t off, size; } battery[] = {
    F(ACLineStatus), F(BatteryFlag), F(BatteryLifePercent), F(BatteryLifeTime), F(BatteryFullLifeTime),
    F(BackupBatteryFlag), F(BackupBatteryLifePercent), F(BackupBatteryLifeTime), F(BackupBatteryFullLifeTime),
    F(BatteryVoltage), F(BatteryCurrent), F(BatteryAverageCurrent), F(BatteryAverageInterval),
    F(BatterymAHourConsumed), F(BatteryTemperature), F(BackupBatteryVoltage), F(BatteryChemistry) };

/* The figures come from coredll.ini (field=value); fields it lacks are 0. */
uint32_t GetSystemPowerStatusEx2(SYSTEM_POWER_STATUS_EX2 *ps, uint32_t len, int update)
{
    char path[4200], line[256];
    if (len < sizeof *ps) return 0;
    memset(ps, 0, sizeof *ps);
    snprintf(path, sizeof path, "%s/coredll.ini", stub_dir());
    FILE *f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f))
        for (size_t i = 0; i < sizeof battery / sizeof *battery; i++) {
            size_t k = strlen(battery[i].key);
            if (strncmp(line, battery[i].key, k) || line[k] != '=') continue;
            long v = strtol(line + k + 1, NULL, 0);
            if (battery[i].size == 1) *((uint8_t *)ps + battery[i].off) = v;
            else { int32_t w = v; memcpy((char *)ps + battery[i].off, &w, 4); }
        }
    if (f) fclose(f);
    return sizeof *ps;
}

/* ---- device clock: an offset (ms) to the host clock in <state>/clock ---- */
static long long host_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

void GetSystemTime(SYSTEMTIME *st)
{
    char p[4200];
    long long off = 0;
    FILE *f = fopen(state_path("clock", p, sizeof p), "r");
    if (f) { if (fscanf(f, "%lld", &off) != 1) off = 0; fclose(f); }
    long long ms = host_ms() + off;
    time_t s = ms / 1000;
    struct tm tm;
    gmtime_r(&s, &tm);
    *st = (SYSTEMTIME){ tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_wday, tm.tm_mday, tm.tm_hour, tm.tm_min, tm.tm_sec, ms % 1000 };
}

int SetSystemTime(const SYSTEMTIME *st)
{
    char p[4200];
    struct tm tm = { .tm_year = st->wYear - 1900, .tm_mon = st->wMonth - 1, .tm_mday = st->wDay,
                     .tm_hour = st->wHour, .tm_min = st->wMinute, .tm_sec = st->wSecond };
    FILE *f = fopen(state_path("clock", p, sizeof p), "w");
    if (!f) return 0;
    fprintf(f, "%lld\n", timegm(&tm) * 1000LL + st->wMilliseconds - host_ms());
    fclose(f);
    return 1;
}

/* ---- wake-up schedules: lines "id yyyy-mm-dd hh:mm:ss program" in <state>/notifications.txt ---- */
typedef struct { int id; SYSTEMTIME t; char app[2048]; } schedule;

static int read_schedule(FILE *f, schedule *s)
{
    char line[2200];
    int y, mo, d, h, mi, se;
    while (f && fgets(line, sizeof line, f))
        if (sscanf(line, "%d %d-%d-%d %d:%d:%d %2047[^\n]", &s->id, &y, &mo, &d, &h, &mi, &se, s->app) == 8) {
            s->t = (SYSTEMTIME){ y, mo, 0, d, h, mi, se, 0 };
            return 1;
        }
    return 0;
}

static void write_schedule(FILE *f, const schedule *s)
{
    fprintf(f, "%d %04d-%02d-%02d %02d:%02d:%02d %s\n", s->id, s->t.wYear, s->t.wMonth, s->t.wDay,
            s->t.wHour, s->t.wMinute, s->t.wSecond, s->app);
}

/* Adds a schedule for the program; a zero time removes the program's schedules. */
int CeRunAppAtTime(const uint16_t *app, const SYSTEMTIME *t)
{
    char a[2048], p[4200], tmp[4300];
    schedule s;
    int id = 0, add = t && t->wYear;
    stub_utf8(app, a, sizeof a, 0);
    snprintf(tmp, sizeof tmp, "%s.new", state_path("notifications.txt", p, sizeof p));
    FILE *in = fopen(p, "r"), *out = fopen(tmp, "w");
    if (!out) { if (in) fclose(in); return 0; }
    while (read_schedule(in, &s)) {
        if (s.id > id) id = s.id;
        if (add || strcmp(s.app, a)) write_schedule(out, &s);
    }
    if (add) { s.id = id + 1; s.t = *t; strcpy(s.app, a); write_schedule(out, &s); }
    if (in) fclose(in);
    fclose(out);
    return rename(tmp, p) == 0;
}

int CeGetUserNotificationHandles(int32_t *handles, uint32_t count, uint32_t *needed)
{
    char p[4200];
    schedule s;
    uint32_t n = 0;
    FILE *f = fopen(state_path("notifications.txt", p, sizeof p), "r");
    while (read_schedule(f, &s)) { if (n < count) handles[n] = s.id; n++; }
    if (f) fclose(f);
    *needed = n;
    return n <= count;
}

/* Fills buffer with a CE_NOTIFICATION_INFO_HEADER, its trigger and the trigger's strings. */
int CeGetUserNotification(int32_t h, uint32_t size, uint32_t *needed, unsigned char *buffer)
{
    char p[4200];
    schedule s;
    int found = 0;
    FILE *f = fopen(state_path("notifications.txt", p, sizeof p), "r");
    while (!found && read_schedule(f, &s)) found = s.id == h;
    if (f) fclose(f);
    if (!found) return 0;
    size_t len = strlen(s.app) + 1;
    *needed = sizeof(CE_NOTIFICATION_INFO_HEADER) + sizeof(CE_NOTIFICATION_TRIGGER) + 2 * (len + 1);
    if (size < *needed) return 0;
    CE_NOTIFICATION_INFO_HEADER *hd = (void *)buffer;
    CE_NOTIFICATION_TRIGGER *tr = (void *)(hd + 1);
    uint16_t *app = (uint16_t *)(tr + 1);
    size_t k = stub_utf16(s.app, app, len);
    app[k + 1] = 0;
    *hd = (CE_NOTIFICATION_INFO_HEADER){ h, 0, tr, NULL };
    *tr = (CE_NOTIFICATION_TRIGGER){ sizeof *tr, CNT_TIME, 0, app, app + k + 1, s.t, { 0 } };
    return 1;
}

/* ---- input panel ---- */
static SIPINFO sip = { sizeof(SIPINFO) };

int SipShowIM(uint32_t flags)
{
    sip.fdwFlags = (sip.fdwFlags & ~SIPF_ON) | (flags & SIPF_ON);
    return 1;
}

int SipGetInfo(SIPINFO *si)
{
    if (si->cbSize != sizeof *si) return 0;
    *si = sip;
    return 1;
}

int SipSetInfo(const SIPINFO *si)
{
    if (si->cbSize != sizeof *si) return 0;
    sip = *si;
    return 1;
}

/* ---- special folders: Folder<CSIDL>=path in coredll.ini, relative to this folder ---- */
int SHGetSpecialFolderPath(void *owner, uint16_t *path, int folder, int create)
{
    char key[32], v[4096], full[8200], *r;
    snprintf(key, sizeof key, "Folder%d", folder);
    if (!stub_setting("coredll.ini", key, v, sizeof v)) return 0;
    snprintf(full, sizeof full, "%s%s%s", v[0] == '/' ? "" : stub_dir(), v[0] == '/' ? "" : "/", v);
    if (create) mkdir(full, 0755);
    if (!(r = realpath(full, NULL))) return 0;
    stub_utf16(r, path, MAX_PATH);
    free(r);
    return 1;
}

/* ---- fonts: loaded into this process's fontconfig, which the drawing library reads ---- */
static char fonts[16][4096];

static void *fontconfig(const char *fn)
{
    static void *lib;
    if (!lib) lib = dlopen("libfontconfig.so.1", RTLD_LAZY);
    return lib ? dlsym(lib, fn) : NULL;
}

int AddFontResource(const uint16_t *file)
{
    char f[4096];
    int (*add)(void *, const char *) = fontconfig("FcConfigAppFontAddFile");
    stub_utf8(file, f, sizeof f, 1);
    if (access(f, R_OK) || !add || !add(NULL, f)) return 0;
    for (int i = 0; i < 16; i++)
        if (!fonts[i][0]) { strcpy(fonts[i], f); break; }
    return 1;
}

int RemoveFontResource(const uint16_t *file)
{
    char f[4096];
    int found = -1;
    void (*clear)(void *) = fontconfig("FcConfigAppFontClear");
    int (*add)(void *, const char *) = fontconfig("FcConfigAppFontAddFile");
    stub_utf8(file, f, sizeof f, 1);
    for (int i = 0; i < 16 && found < 0; i++)
        if (!strcmp(fonts[i], f)) found = i;
    if (found < 0 || !clear || !add) return 0;
    fonts[found][0] = 0;
    clear(NULL);
    for (int i = 0; i < 16; i++)
        if (fonts[i][0]) add(NULL, fonts[i]);
    return 1;
}

/* ---- the deepest X window at a screen point, which is a control's Handle under Mono ---- */
void *WindowFromPoint(POINT pt)
{
    static void *x11, *dpy;
    if (!x11) x11 = dlopen("libX11.so.6", RTLD_LAZY);
    void *(*open)(const char *) = x11 ? dlsym(x11, "XOpenDisplay") : NULL;
    unsigned long (*root)(void *) = x11 ? dlsym(x11, "XDefaultRootWindow") : NULL;
    int (*translate)(void *, unsigned long, unsigned long, int, int, int *, int *, unsigned long *) =
        x11 ? dlsym(x11, "XTranslateCoordinates") : NULL;
    if (!dpy && open) dpy = open(NULL);
    if (!dpy) return NULL;
    unsigned long src = root(dpy), dst = src, child;
    int x = pt.x, y = pt.y;
    for (;;) {
        if (!translate(dpy, src, dst, x, y, &x, &y, &child)) return NULL;
        if (!child) return (void *)dst;
        src = dst;
        dst = child;
    }
}
