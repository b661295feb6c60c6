/*
 * Stand-in, not the real driver: DCamUSB.dll for Radoma1220Class (and the base constructor of
 * Legacy1220Class), built by gcc into libDCamUSB.so. It simulates two line-sensor units of
 * 2068 x 1 words, deterministically: a capture gives the dark level plus, while the electronic
 * shutter is off, light in proportion to exposure time and gain (spectrometer.h).
 * Only the functions that Radoma1220Class calls. Calls return 0 on failure and DcamGetLastError
 * tells why; DcamOpen returns the unit index as its device id, or -1.
 * IxnoTix.dll.config maps the decorated names of DcamGetDeviceCount to DcamGetDeviceCount.
 */
#include <stdio.h>
#include <unistd.h>
#include "spectrometer.h"

#define NUNITS 2
#define WIDTH 2068
#define HEIGHT 1
#define HEADER 10          /* words before the 2048 pixels */
#define CLOCKS_PER_MS 6000.0

enum { dcCode_Success = 0, dcCode_NoInit = 2, dcCode_NotConnected = 6, dcCode_InvalidParam = 9 };

typedef struct {
    int open, armed, lasterr;
    int gain, offset, mpp, trigmode, trigpol, ccdtype, eshutter, ledmode, opmode, count;
    int exposure, linetime; /* clocks */
} unit_t;

static int initialized;
static int lasterr_other = dcCode_NoInit;
static unit_t units[NUNITS] = {
    { .gain = 1, .ccdtype = 13, .count = 1, .exposure = 60000, .linetime = 62080 },
    { .gain = 1, .ccdtype = 13, .count = 1, .exposure = 60000, .linetime = 62080 } };

/* the unit behind id when it is open, else NULL with the reason kept for DcamGetLastError */
static unit_t *opened(int id)
{
    if (id < 0 || id >= NUNITS) {
        lasterr_other = initialized ? dcCode_NotConnected : dcCode_NoInit;
        return NULL;
    }
    units[id].lasterr = !initialized ? dcCode_NoInit : units[id].open ? dcCode_Success : dcCode_NotConnected;
    return units[id].lasterr == dcCode_Success ? &units[id] : NULL;
}

int DcamInitialize(void) { initialized = 1; lasterr_other = dcCode_Success; return 1; }
int DcamGetDeviceCount(void) { return initialized ? NUNITS : 0; }
unsigned DcamGetLastError(int id) { return id >= 0 && id < NUNITS ? units[id].lasterr : lasterr_other; }

int DcamOpen(int index)
{
    if (!initialized || index < 0 || index >= NUNITS) {
        lasterr_other = initialized ? dcCode_InvalidParam : dcCode_NoInit;
        return -1;
    }
    units[index].open = 1;
    units[index].armed = 0;
    units[index].lasterr = dcCode_Success;
    return index;
}

int DcamClose(int id) { unit_t *u = opened(id); if (!u) return 0; u->open = u->armed = 0; return 1; }
int DcamStop(int id) { unit_t *u = opened(id); if (!u) return 0; u->armed = 0; return 1; }
int DcamDeviceIsAlive(int id) { return opened(id) ? 1 : 0; }

int DcamGetDeviceInformation(int id, int type, char *buf, int size)
{
    if (!opened(id) || type < 0 || type > 2) return 0;
    if (type == 0) snprintf(buf, size, "SIM-LINE-%d", WIDTH);
    else if (type == 1) snprintf(buf, size, "SIM1220-%04d", id + 1);
    else snprintf(buf, size, "stand-in 1.0");
    return 1;
}

int DcamGetImageSize(int id, int *w, int *h) { if (!opened(id)) return 0; *w = WIDTH; *h = HEIGHT; return 1; }
int DcamGetBitPerPixel(int id, int *bits) { if (!opened(id)) return 0; *bits = 16; return 1; }

#define SET(Name, field) int DcamSet##Name(int id, int v) { unit_t *u = opened(id); if (!u) return 0; u->field = v; return 1; }
#define GET(Name, field) int DcamGet##Name(int id, int *v) { unit_t *u = opened(id); if (!u) return 0; *v = u->field; return 1; }
SET(Gain, gain) GET(Gain, gain)
SET(Offset, offset) GET(Offset, offset)
SET(MPPMode, mpp) GET(MPPMode, mpp)
SET(TriggerMode, trigmode) GET(TriggerMode, trigmode)
SET(TriggerPolarity, trigpol) GET(TriggerPolarity, trigpol)
SET(CCDType, ccdtype) GET(CCDType, ccdtype)
SET(ElectronicShutter, eshutter) GET(ElectronicShutter, eshutter)
SET(MeasureDataCount, count) GET(MeasureDataCount, count)
SET(ExposureTime, exposure) GET(ExposureTime, exposure)
SET(LineTime, linetime) GET(LineTime, linetime)
SET(OperatingMode, opmode)
SET(LEDOperatingMode, ledmode)

/* size is the buffer's size in bytes. Internal triggering captures at once; an external trigger
   never comes, so that capture stays pending. */
int DcamCaptureEx(int id, unsigned short *buf, int size)
{
    unit_t *u = opened(id);
    if (!u) return 0;
    u->armed = 1;
    if (u->trigmode != 0) return 1;
    double dark = SIM_DARK + u->offset;
    double light = u->eshutter ? 0 : SIM_COUNTS_PER_MS * u->exposure / CLOCKS_PER_MS * u->gain;
    int n = WIDTH * HEIGHT < size / 2 ? WIDTH * HEIGHT : size / 2;
    for (int i = 0; i < n; i++)
        buf[i] = i < HEADER || i >= HEADER + 2048 ? (unsigned short)dark
                                                  : (unsigned short)sim_counts(dark, light, i - HEADER, 2048);
    return 1;
}

int DcamWait(int id, int *status, int timeout)
{
    unit_t *u = opened(id);
    if (!u || !u->armed) return 0;
    if (u->trigmode != 0) { usleep(1000); *status = 1; return 1; }
    u->armed = 0;
    *status = 0;
    return 1;
}
