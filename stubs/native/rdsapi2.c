/* Stand-in for the phone's RDS decoder (RDSAPI2.dll), for running here. It drives the FM tuner
   stand-in (libGFMAPI.so beside it) and, from its own thread as on the phone, calls the program
   back: the tune results (80-83) and, on a station with RDS, its data from stations.txt as it
   "arrives" over a second or two (radio text keeps cycling, clock time every minute). The
   reason numbers are PRCallbackReason's in mPowerRadio.vb. Calls return 0 on success. */
#include <limits.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>
#include "tuner.h"

enum { PROGREF = 20, PS, AFLIST, TA, MS, DI, ECC, TXT, ODA, CLK, TMC, EON, EONPS, EONAF,
	EONPROG, DBGMSG = 90 };

/* When each item arrives after a tune (ms) and its group type code (2 * group + B). */
static const struct { int ms, code, group; } plan[] = {
	{250, PROGREF, 0}, {600, PS, 0}, {700, DI, 0}, {750, TA, 0}, {800, MS, 0},
	{1000, ECC, 2}, {1200, AFLIST, 0}, {1300, ODA, 6}, {1400, TMC, 16},
	{1600, EON, 28}, {1700, EONPS, 28}, {1800, EONAF, 28}, {1900, EONPROG, 28} };
#define NPLAN ((int)(sizeof plan / sizeof plan[0]))
#define TXT_MS 900      /* first radio text (2A), then every TXT_EVERY, a new line every 8th */
#define TXT_EVERY 500
#define CLK_MS 1500     /* first clock time (4A), then every minute */

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cv;
static int running, handle, enabled, loglevel;
static void (*cb)(int);
static struct { int code; long long due; } q[16];   /* tune results still to send */
static int nq;
static const struct station *cur;                   /* the station being received */
static long long t0, clk_next;
static int step, ntxt, line, groups, oda_agtc, oda_aid;
static char dbg[256];

static long long now_ms(void)
{
	struct timespec ts;
	clock_gettime(CLOCK_MONOTONIC, &ts);
	return ts.tv_sec * 1000LL + ts.tv_nsec / 1000000;
}

static void wait_until(long long due)
{
	struct timespec ts = { due / 1000, due % 1000 * 1000000 };
	pthread_cond_timedwait(&cv, &mu, &ts);
}

/* A tune (or resync): reception of the new frequency's RDS starts from nothing. */
static void restart(long long t)
{
	cur = gfm_station();
	if (cur && !cur->pi) cur = NULL;
	t0 = t;
	clk_next = t + CLK_MS;
	step = ntxt = groups = oda_agtc = oda_aid = 0;
	line = -1;
}

static int wanted(int code)
{
	if (code == AFLIST) return cur->naf > 0;
	if (code == ODA || code == TMC) return cur->tmc;
	if (code >= EON && code <= EONPROG) return cur->eon != 0;
	return 1;
}

/* The next item due, with its time; 0 when nothing will come. */
static int next(long long *due)
{
	int code = 0;
	*due = LLONG_MAX;
	if (!cur) return 0;
	while (step < NPLAN && !wanted(plan[step].code)) step++;
	if (step < NPLAN) *due = t0 + plan[step].ms, code = plan[step].code;
	if (cur->nrt && t0 + TXT_MS + TXT_EVERY * ntxt < *due)
		*due = t0 + TXT_MS + TXT_EVERY * ntxt, code = TXT;
	if (clk_next < *due) *due = clk_next, code = CLK;
	return code;
}

static void take(int code)
{
	if (code == TXT) {
		line = ntxt++ / 8 % cur->nrt;
		groups |= 1 << 4;
	} else if (code == CLK) {
		clk_next += 60000;
		groups |= 1 << 8;
	} else {
		groups |= 1 << plan[step++].group;
		if (code == ODA) oda_agtc = 16, oda_aid = 0xCD46;   /* TMC carried in group 8A */
	}
}

static struct { void (*f)(int); int code, lvl; } job;   /* the callback being made */

static void *call(void *arg)
{
	job.f(job.code);
	if (job.lvl) job.f(DBGMSG);
	return arg;
}

/* Called with mu held; lets go of it while the program handles the callback. Each callback
   runs on a thread of its own that ends after it, so the runtime, which adopts a thread that
   calls into it, has no thread of ours left to wait for when the program exits. */
static void send(int code)
{
	pthread_t th;
	if (!handle || !enabled || !cb) return;
	job.f = cb, job.code = code, job.lvl = loglevel;
	if (job.lvl) snprintf(dbg, sizeof dbg, "RDS %d kHz: event %d, groups 0x%X\r\n", gfm_frequency(), code, groups);
	pthread_mutex_unlock(&mu);
	if (!pthread_create(&th, NULL, call, NULL)) pthread_join(th, NULL);
	pthread_mutex_lock(&mu);
}

static void *worker(void *arg)
{
	long long t, due;
	int code;
	pthread_mutex_lock(&mu);
	for (;;) {
		t = now_ms();
		if (nq) {
			if (q[0].due > t) { wait_until(q[0].due); continue; }
			code = q[0].code;
			memmove(q, q + 1, --nq * sizeof q[0]);
			restart(t);
			if (code) send(code);
		} else if (!(code = next(&due))) pthread_cond_wait(&cv, &mu);
		else if (due > t) wait_until(due);
		else {
			take(code);
			send(code);
		}
	}
	return arg;
}

static void on_tune(int code, int delay_ms)
{
	long long due = now_ms() + delay_ms;
	pthread_mutex_lock(&mu);
	if (nq && q[nq - 1].due > due) due = q[nq - 1].due;
	if (nq < 16) q[nq].code = code, q[nq++].due = due;
	pthread_cond_signal(&cv);
	pthread_mutex_unlock(&mu);
}

intptr_t RdsInit(void)
{
	pthread_condattr_t ca;
	pthread_t th;
	int h;
	pthread_mutex_lock(&mu);
	if (!handle && (handle = FMOpen(0))) {
		gfm_set_notify(on_tune);
		enabled = 1;
		if (!running) {
			pthread_condattr_init(&ca);
			pthread_condattr_setclock(&ca, CLOCK_MONOTONIC);
			pthread_cond_init(&cv, &ca);
			running = !pthread_create(&th, NULL, worker, NULL);
			pthread_detach(th);
		}
	}
	h = handle;
	pthread_mutex_unlock(&mu);
	return h;
}

int RdsExit(void)
{
	int h;
	pthread_mutex_lock(&mu);
	h = handle;
	handle = 0;
	pthread_mutex_unlock(&mu);
	return FMClose(h);
}

int RdsRegisterCallback(void (*f)(int))
{
	pthread_mutex_lock(&mu);
	cb = f;
	pthread_mutex_unlock(&mu);
	return 0;
}

/* Turning events on resynchronises: the station's RDS arrives again. */
int RdsEnableEvents(int on)
{
	pthread_mutex_lock(&mu);
	enabled = on != 0;
	pthread_mutex_unlock(&mu);
	if (on) on_tune(0, 0);
	return 0;
}

int RdsSetLogLevel(int lvl)
{
	pthread_mutex_lock(&mu);
	loglevel = lvl;
	pthread_mutex_unlock(&mu);
	return 0;
}

int RdsGetDbgMsg(char *msg)
{
	pthread_mutex_lock(&mu);
	snprintf(msg, 256, "%s", dbg);
	pthread_mutex_unlock(&mu);
	return 0;
}

int RdsGetFrequency(void)
{
	return gfm_frequency();
}

/* The getters answer from the station being received; 1 (and zeros) off-station. */
static const struct station *hold(void)
{
	pthread_mutex_lock(&mu);
	return cur;
}

static int done(const struct station *s)
{
	pthread_mutex_unlock(&mu);
	return !s;
}

int RdsGetPSname(char *ps)
{
	const struct station *s = hold();
	snprintf(ps, 20, "%s", s ? s->ps : "");
	return done(s);
}

int RdsGetTxt(uint16_t *txt)
{
	const struct station *s = hold();
	const unsigned char *p = (const unsigned char *)(s && line >= 0 ? s->rt[line] : "");
	unsigned c;
	int n = 0;
	while (*p && n < 127) {
		c = *p++;
		if (c >= 0xE0 && p[0] && p[1]) c = (c & 15) << 12 | (p[0] & 63) << 6 | (p[1] & 63), p += 2;
		else if (c >= 0xC0 && p[0]) c = (c & 31) << 6 | (*p++ & 63);
		txt[n++] = c;
	}
	txt[n] = 0;
	return done(s);
}

int RdsGetDI(int *stereo, int *artificial, int *compressed, int *dynpty)
{
	const struct station *s = hold();
	int di = s ? s->di : 0;
	*stereo = di & 1, *artificial = di >> 1 & 1, *compressed = di >> 2 & 1, *dynpty = di >> 3 & 1;
	return done(s);
}

int RdsGetTA(int *ta)
{
	const struct station *s = hold();
	*ta = s ? s->ta : 0;
	return done(s);
}

int RdsGetMS(int *ms)
{
	const struct station *s = hold();
	*ms = s ? s->ms : 0;
	return done(s);
}

int RdsGetECClang(int *ecc, int *lang)
{
	const struct station *s = hold();
	*ecc = s ? s->ecc : 0;
	*lang = s ? s->lang : 0;
	return done(s);
}

int RdsGetEON(int *eon)
{
	const struct station *s = hold();
	*eon = s && s->eon;
	return done(s);
}

int RdsGetTMC(int *tmc)
{
	const struct station *s = hold();
	*tmc = s ? s->tmc : 0;
	return done(s);
}

int RdsGet20(int *pi, int *country, int *coverage, int *progref, int *pty, int *tp)
{
	const struct station *s = hold();
	*pi = s ? s->pi : 0;
	*country = *pi >> 12, *progref = *pi & 0xFF;
	*coverage = s ? s->cov : 0, *pty = s ? s->pty : 0, *tp = s ? s->tp : 0;
	return done(s);
}

/* The host's UTC time; the station's offset (half hours) is left for the program to add. */
int RdsGetDateTimeUTC(int *offs, int *hh, int *mm, int *y, int *m, int *d, int *wd, int *wk, int *wy)
{
	const struct station *s;
	time_t now = time(NULL);
	struct tm tm;
	char w[16];
	gmtime_r(&now, &tm);
	strftime(w, sizeof w, "%V %G", &tm);
	sscanf(w, "%d %d", wk, wy);
	*hh = tm.tm_hour, *mm = tm.tm_min, *y = tm.tm_year + 1900, *m = tm.tm_mon + 1, *d = tm.tm_mday;
	*wd = tm.tm_wday ? tm.tm_wday : 7;
	s = hold();
	*offs = s ? s->offs : 0;
	return done(s);
}

/* The station's frequency, then its alternatives, then 0. */
static void aflist(const struct station *s, int *t)
{
	int i, n = s ? s->naf : -1;
	for (i = 0; i < n; i++) t[i + 1] = s->af[i];
	t[0] = s ? s->freq : 0;
	t[n + 1] = 0;
}

int RdsGetAFlist(int *t)
{
	const struct station *s = hold();
	aflist(s, t);
	return done(s);
}

/* EON: the other network named by the station's EON PI, as the table has it. */
int RdsGetEONAFlist(char *ps, int *t, int *pitn, int *ptytn, int *tptn, int *pion, int *ptyon,
	int *tpon, int *taon)
{
	const struct station *s = hold(), *on = s && s->eon ? gfm_find(s->eon) : NULL;
	snprintf(ps, 20, "%s", on ? on->ps : "");
	aflist(on, t);
	*pitn = s ? s->pi : 0, *ptytn = s ? s->pty : 0, *tptn = s ? s->tp : 0, *pion = s ? s->eon : 0;
	*ptyon = on ? on->pty : 0, *tpon = on ? on->tp : 0, *taon = on ? on->ta : 0;
	return done(s);
}

int RdsGet3A(int *agtc, int *msgbits, int *aid)
{
	const struct station *s = hold();
	*agtc = oda_agtc, *msgbits = 0, *aid = oda_aid;
	return done(s);
}

int RdsGetDevInfo(int *api, int *drv, int *cap, char *name)
{
	gfm_devinfo(api, drv, cap, name, 20);
	return 0;
}

int RdsGetApiVersion(void)
{
	return RDSAPI_VERSION;
}

/* One character per group type code (0A, 0B, 1A, ...): '*' seen since the tune, '-' not. */
int RdsGetGroupIndicator(char *g)
{
	int i;
	pthread_mutex_lock(&mu);
	for (i = 0; i < 32; i++) g[i] = groups >> i & 1 ? '*' : '-';
	g[32] = 0;
	pthread_mutex_unlock(&mu);
	return 0;
}
