/* Stand-in for the phone's FM tuner driver (GFMAPI.dll), for running here. The "air" is the
   station table stations.txt (path: $FM_STATIONS, else stations.txt beside this library): the
   tuner hears a station's RSSI on its exact frequency, nothing elsewhere. Frequencies are kHz.
   Calls return 0 on success, 1 on a bad handle, property or value. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "tuner.h"

enum { AFJUMP, AUDIOPATH, BAND, DEEMPHASIS, FREQUENCY, MIN_SEEK_RSSI, MONO, MUTE, RSSI,
	STEREOBLEND, VOLUME, CARRIER_DETECT, POWER, PROP_LAST };

#define MAXST 32
#define SEEK_STEP 100   /* kHz, the chip's seek grid from the start frequency */

static struct station st[MAXST];
static int nst, handle;
static int prop[PROP_LAST] = { [POWER] = 4, [VOLUME] = 50, [MIN_SEEK_RSSI] = 20 };
/* Settable range of each property the program sets; hi < 0: not settable here. */
static const int lim[PROP_LAST][2] = {
	[AFJUMP] = {0, -1}, [AUDIOPATH] = {0, 1}, [BAND] = {0, 2}, [DEEMPHASIS] = {0, -1},
	[FREQUENCY] = {0, -1}, [MIN_SEEK_RSSI] = {0, 255}, [MONO] = {0, 1}, [MUTE] = {0, 1},
	[RSSI] = {0, -1}, [STEREOBLEND] = {0, 100}, [VOLUME] = {0, 100},
	[CARRIER_DETECT] = {0, -1}, [POWER] = {0, 4} };
static const int bands[3][2] = { {87500, 108000}, {76000, 91000}, {76000, 108000} };
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static void (*notify)(int code, int delay_ms);

static char *trim(char *s)
{
	char *e;
	while (*s == ' ' || *s == '\t') s++;
	e = s + strlen(s);
	while (e > s && strchr(" \t\r\n", e[-1])) *--e = 0;
	return s;
}

/* freq|rssi|PI|PS|PTY|TP|TA|M/S|DI|ECC|lang|coverage|text...|AF,AF|EON PI|TMC|offset */
static int parse(char *line, struct station *s)
{
	char *f[MAXRT + 20], *p = line, *a;
	int n = 0, i;
	while (n < MAXRT + 20) {
		f[n++] = p;
		if (!(p = strchr(p, '|'))) break;
		*p++ = 0;
	}
	if (n < 17) return 0;
	for (i = 0; i < n; i++) f[i] = trim(f[i]);
	memset(s, 0, sizeof *s);
	s->freq = atoi(f[0]);
	s->rssi = atoi(f[1]);
	s->pi = strtol(f[2], NULL, 16);
	snprintf(s->ps, sizeof s->ps, "%-8.8s", f[3]);
	s->pty = atoi(f[4]);
	s->tp = atoi(f[5]);
	s->ta = atoi(f[6]);
	s->ms = f[7][0] == 'M';
	for (i = 0; i < 4 && f[8][i]; i++) s->di |= (f[8][i] == '1') << i;
	s->ecc = strtol(f[9], NULL, 16);
	s->lang = strtol(f[10], NULL, 16);
	s->cov = atoi(f[11]);
	for (i = 12; i < n - 4 && s->nrt < MAXRT; i++)
		if (strcmp(f[i], "-")) snprintf(s->rt[s->nrt++], sizeof s->rt[0], "%s", f[i]);
	for (a = strtok(f[n - 4], ","); a && s->naf < MAXAF; a = strtok(NULL, ","))
		if (atoi(a) > 0) s->af[s->naf++] = atoi(a);
	s->eon = strtol(f[n - 3], NULL, 16);
	s->tmc = atoi(f[n - 2]);
	s->offs = atoi(f[n - 1]);
	return s->freq > 0;
}

static int load(void)
{
	char path[1024], line[2048];
	const char *e;
	const char *env = getenv("FM_STATIONS");
	Dl_info di;
	FILE *fp;
	if (env && *env) snprintf(path, sizeof path, "%s", env);
	else {
		dladdr((void *)load, &di);
		e = strrchr(di.dli_fname, '/');
		snprintf(path, sizeof path, "%.*sstations.txt", e ? (int)(e + 1 - di.dli_fname) : 0, di.dli_fname);
	}
	if (!(fp = fopen(path, "r"))) return 0;
	nst = 0;
	while (nst < MAXST && fgets(line, sizeof line, fp))
		if (*trim(line) && line[0] != '#' && parse(line, &st[nst])) nst++;
	fclose(fp);
	return nst;
}

static const struct station *at(int f)
{
	int i;
	for (i = 0; i < nst && prop[POWER] == 0; i++)
		if (st[i].freq == f) return &st[i];
	return NULL;
}

const struct station *gfm_station(void)
{
	const struct station *s;
	pthread_mutex_lock(&mu);
	s = at(prop[FREQUENCY]);
	pthread_mutex_unlock(&mu);
	return s;
}

const struct station *gfm_find(int pi)
{
	int i;
	for (i = 0; i < nst; i++)
		if (st[i].pi == pi) return &st[i];
	return NULL;
}

int gfm_frequency(void)
{
	return prop[FREQUENCY];
}

void gfm_devinfo(int *api, int *drv, int *cap, char *name, int len)
{
	int i;
	*api = GFMAPI_VERSION;
	*drv = FMDRV_VERSION;
	for (*cap = 0, i = 0; i < PROP_LAST; i++)
		if (lim[i][1] >= 0 || i == FREQUENCY || i == RSSI) *cap |= 1 << i;
	snprintf(name, len, "FM tuner stand-in");
}

void gfm_set_notify(void (*fn)(int code, int delay_ms))
{
	notify = fn;
}

static void tell(int code, int delay_ms)
{
	if (notify) notify(code, delay_ms);
}

int FMOpen(int index)
{
	if (index != 0 || !load()) return 0;
	pthread_mutex_lock(&mu);
	handle = index + 1;
	pthread_mutex_unlock(&mu);
	return handle;
}

int FMClose(int h)
{
	if (!h || h != handle) return 1;
	pthread_mutex_lock(&mu);
	handle = 0;
	prop[POWER] = 4;
	pthread_mutex_unlock(&mu);
	tell(0, 0);
	return 0;
}

/* Keeps the frequency inside the band; returns 1 when it had to move. */
static int inband(void)
{
	const int *b = bands[prop[BAND]];
	if (prop[FREQUENCY] >= b[0] && prop[FREQUENCY] <= b[1]) return 0;
	prop[FREQUENCY] = b[0];
	return 1;
}

int FMPowerOn(int h, int on, int band)
{
	if (!h || h != handle || band < 0 || band > 2) return 1;
	pthread_mutex_lock(&mu);
	prop[POWER] = on ? 0 : 4;
	prop[BAND] = band;
	inband();
	pthread_mutex_unlock(&mu);
	tell(0, 0);
	return 0;
}

int FMSetProp(int h, int id, int v)
{
	int code = -1;
	if (!h || h != handle || id < 0 || id >= PROP_LAST) return 1;
	pthread_mutex_lock(&mu);
	if (id == FREQUENCY) {
		const int *b = bands[prop[BAND]];
		code = v >= b[0] && v <= b[1] ? 80 : 83;
		if (code == 80) prop[FREQUENCY] = v;
	} else if (v >= lim[id][0] && v <= lim[id][1]) {
		prop[id] = v;
		if (id == BAND && inband()) code = 80;
	} else id = -1;
	pthread_mutex_unlock(&mu);
	if (code > 0) tell(code, 40);
	return id < 0 || code == 83;
}

int FMGetProp(int h, int id, int *v)
{
	const struct station *s;
	if (!h || h != handle || id < 0 || id >= PROP_LAST || id == CARRIER_DETECT) return 1;
	pthread_mutex_lock(&mu);
	s = at(prop[FREQUENCY]);
	*v = id == RSSI ? (s ? s->rssi : 0) : prop[id];
	pthread_mutex_unlock(&mu);
	return 0;
}

/* Steps SEEK_STEP at a time to the next station at or above the minimum seek RSSI: 81 when
   found, 82 at the band's end (the tuner stays where it was). A forward seek from the band's
   top starts at its bottom, a backward one from the bottom at its top. */
int FMSeek(int h, int cmd)
{
	const struct station *s;
	const int *b;
	int f, step = cmd == 1 ? -SEEK_STEP : SEEK_STEP, n = 0, code = 82;
	if (!h || h != handle || cmd < 0 || cmd > 2) return 1;
	if (cmd == 2) return 0;
	pthread_mutex_lock(&mu);
	b = bands[prop[BAND]];
	f = prop[FREQUENCY];
	if (step > 0 && f >= b[1]) f = b[0] - step;
	if (step < 0 && f <= b[0]) f = b[1] - step;
	for (f += step; f >= b[0] && f <= b[1]; f += step, n++)
		if ((s = at(f)) && s->rssi >= prop[MIN_SEEK_RSSI]) {
			prop[FREQUENCY] = f;
			code = 81;
			break;
		}
	pthread_mutex_unlock(&mu);
	tell(code, 60 + 3 * n);
	return 0;
}
