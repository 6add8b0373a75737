/* Shared by the stand-ins for the phone's FM driver (gfmapi.c) and RDS decoder (rdsapi2.c):
   the station table and the tuner calls the decoder makes. */
#ifndef TUNER_H
#define TUNER_H

#define MAXRT 4   /* radio text lines per station */
#define MAXAF 25  /* alternative frequencies per station (RDS allows 25) */

/* Versions: major in the low word, minor in the high word. */
#define GFMAPI_VERSION 1
#define FMDRV_VERSION (1 | (2 << 16))
#define RDSAPI_VERSION 2

/* One line of stations.txt; PI 0 means the station sends no RDS. */
struct station {
	int freq, rssi, pi;                 /* kHz, 0-100, PI code */
	char ps[9];
	int pty, tp, ta, ms, di, ecc, lang, cov;
	int nrt;
	char rt[MAXRT][200];                /* UTF-8 */
	int naf, af[MAXAF];
	int eon, tmc, offs;                 /* PI of the other network, TMC flag, half hours */
};

/* The station the tuner is on (NULL off-station or powered off), the station with a PI. */
const struct station *gfm_station(void);
const struct station *gfm_find(int pi);
int gfm_frequency(void);
void gfm_devinfo(int *api, int *drv, int *cap, char *name, int len);
/* The decoder hears of each tune: code (80-83, 0 = no callback) due after delay_ms. */
void gfm_set_notify(void (*fn)(int code, int delay_ms));
int FMOpen(int index);
int FMClose(int h);

#endif
