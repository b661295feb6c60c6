/*
 * Stand-in, not the real driver: Legacy1220Radoma.dll for Legacy1220Class, built by gcc into
 * libLegacy1220Radoma.so. It simulates one unit (device id 0) with a shutter / ND filter box on
 * index 0, deterministically: a frame of 2048 floats gives the dark level plus, while the
 * electronic shutter mode is 1, light in proportion to exposure time and gain, a tenth of it
 * with the ND filter in (spectrometer.h). Exposure times are in seconds. In external trigger
 * mode no trigger comes, so GS1220_CaptureFrame fails with 0. The unit holds no background of its
 * own, so GS1220_SetBackgroundClear has nothing to clear. Only the functions that Legacy1220Class
 * calls; an unopened unit, and a gain outside 1 to 4, are answered with 0.
 */
#include "spectrometer.h"

#define NUNITS 1
#define NPIXELS 2048

typedef struct {
    int open, gain, offset, mpp, esmode, trigmode, trigpol, nd;
    double exposure_s;
    float frame[NPIXELS];
} unit_t;

static int initialized, active, nd_active;
static unit_t units[NUNITS];

static unit_t *opened(void) { return initialized && units[active].open ? &units[active] : 0; }

void GS1220_Init(void) { initialized = 1; }
void GS1220_Finish(void) { for (int i = 0; i < NUNITS; i++) units[i].open = 0; initialized = 0; }

int GS1220_SetActiveDeviceId(int id)
{
    if (id >= 0 && id < NUNITS) active = id;
    return active;
}

int GS1220_OpenComm(int id)
{
    if (!initialized || id < 0 || id >= NUNITS) return -1;
    active = id;
    units[id].open = 1;
    return id;
}

int GS1220_CloseComm(void) { unit_t *u = opened(); if (!u) return 0; u->open = 0; return 1; }
int GS1220_GetOnline(void) { return opened() ? 1 : 0; }
int GS1220_GetSettings(void) { return opened() ? 1 : 0; }

int GS1220_SetDefaults(void)
{
    unit_t *u = opened();
    if (!u) return 0;
    u->gain = 1; u->offset = 0; u->mpp = 0; u->esmode = 0; u->trigmode = 0; u->trigpol = 0;
    u->exposure_s = 0.01;
    return 1;
}

void GS1220_SetBackgroundClear(void) {}

#define SET(Name, field) int GS1220_Set##Name(int v) { unit_t *u = opened(); if (!u) return 0; u->field = v; return 1; }
SET(Offset, offset) SET(MPP, mpp) SET(ElectronicShutterMode, esmode)
SET(TriggerMode, trigmode) SET(TriggerPolarity, trigpol)
/* gains are 1 to 4; any other is refused and the unit keeps its gain */
int GS1220_SetGain(int gain)
{
    unit_t *u = opened();
    if (!u || gain < 1 || gain > 4) return 0;
    u->gain = gain;
    return 1;
}
int GS1220_GetGain(void) { unit_t *u = opened(); return u ? u->gain : 0; }
int GS1220_GetOffset(void) { unit_t *u = opened(); return u ? u->offset : 0; }
int GS1220_GetTriggerMode(int *mode) { unit_t *u = opened(); if (!u) return 0; *mode = u->trigmode; return 1; }
int GS1220_GetTriggerPolarity(int *pol) { unit_t *u = opened(); if (!u) return 0; *pol = u->trigpol; return 1; }

double GS1220_GetExposureTime(void) { unit_t *u = opened(); return u ? u->exposure_s : 0; }
int GS1220_SetExposureTime(double s, int autoLineTime)
{
    unit_t *u = opened();
    if (!u || s <= 0) return 0;
    u->exposure_s = s;
    return 1;
}

int GS1220_CaptureFrameStartAcquisition(void)
{
    unit_t *u = opened();
    if (!u) return 0;
    double light = u->esmode == 1 ? SIM_COUNTS_PER_MS * u->exposure_s * 1000 * u->gain * (u->nd ? 0.1 : 1) : 0;
    for (int i = 0; i < NPIXELS; i++) u->frame[i] = (float)sim_counts(SIM_DARK + u->offset, light, i, NPIXELS);
    return 1;
}
int GS1220_CaptureFrameGetData(void) { return opened() ? 1 : 0; }
int GS1220_CaptureFrame(void)
{
    unit_t *u = opened();
    return u && u->trigmode != 0 ? 0 : GS1220_CaptureFrameStartAcquisition();
}

void GS1220_GetCaptureFrameData(float *cx, int *length)
{
    unit_t *u = opened();
    *length = u ? NPIXELS : 0;
    for (int i = 0; i < *length; i++) cx[i] = u->frame[i];
}

int GS1220_ShutterND_SetActiveDeviceIndex(int index)
{
    if (index < 0 || index >= NUNITS) return 0;
    nd_active = index;
    return 1;
}
int GS1220_ShutterND_GetNDfilterInPlay(void) { return 1; }
int GS1220_ShutterND_SetNdFilter(int state) { units[nd_active].nd = state != 0; return 1; }
int GS1220_ShutterND_GetNDfilterPosition(void) { return units[nd_active].nd; }
