/*
 * Stand-in, not the real driver: sdacq32mp.dll for Radoma1290Class (through CSDACQ32MP), built
 * by gcc into libsdacq32mp.so. It simulates two units, device IDs 1 and 2, each with a sensor of
 * 1044 pixels of which 1024 are read, deterministically: a spectrum gives the dark level plus,
 * while digital output 1 holds the shutter open, light in proportion to the integration time
 * (spectrometer.h). Integration times are in ms in the three ranges of the SetIntegrationTime
 * calls. Only the functions that Radoma1290Class calls; they return 0 (ERR_OK), or -1 with the
 * reason kept for SDACQMP_GetErrorCode.
 */
#include <stdint.h>
#include <string.h>
#include "spectrometer.h"

#define NUNITS 2
#define SENSOR_LENGTH 1044
#define NSPECTRA (SENSOR_LENGTH - 20)
#define NCHANNELS 16

typedef struct { int16_t type, length, binAreas, physRows; } SENSORCONFIG_X;
typedef struct { double c[5]; } SENSORCOEFFS_X;
typedef struct { int32_t size; SENSORCONFIG_X config; int32_t reserved; SENSORCOEFFS_X coeffs; } SENSORPARAMS_X;
typedef struct {
    int32_t size; int16_t ifType, feeType, muxType, numSensorChannels; int32_t reserved;
    SENSORCONFIG_X sensor[16];
} HWSETTINGS_X;
typedef struct { int32_t level, code; char funcName[50]; int32_t info, interfaceNumber; } LLErrorCodeInternal;

typedef struct { int open, shutter; int64_t averages; double it_ms; double data[NSPECTRA]; } unit_t;

static unit_t units[NUNITS] = { { .it_ms = 10, .averages = 1 }, { .it_ms = 10, .averages = 1 } };
static int channelDevice[NCHANNELS]; /* device ID mapped to each allocated channel, 0 when free */
static LLErrorCodeInternal lastError;
static const SENSORCONFIG_X sensor = { 1, SENSOR_LENGTH, 1, 1 };

static int fail(const char *func, int code, int id)
{
    lastError.level = 1;
    lastError.code = code;
    strncpy(lastError.funcName, func, sizeof lastError.funcName - 1);
    lastError.info = 0;
    lastError.interfaceNumber = id;
    return -1;
}

/* the unit with device ID id when it is open, else NULL with the error kept */
static unit_t *opened(int id, const char *func)
{
    if (id < 1 || id > NUNITS) { fail(func, 1, id); return NULL; }     /* no such device */
    if (!units[id - 1].open) { fail(func, 2, id); return NULL; }       /* device not opened */
    return &units[id - 1];
}

static int allocated(const int *ch) { return *ch >= 1 && *ch < NCHANNELS && channelDevice[*ch]; }

static unit_t *channelUnit(const int *ch, const char *func)
{
    if (!allocated(ch)) { fail(func, 3, 0); return NULL; } /* no such channel */
    return opened(channelDevice[*ch], func);
}

int SDACQMP_InitLibrary(int flags, int deviceType, int res) { return 0; }
int SDACQMP_ErrorMessages(int on) { return 0; }

int SDACQMP_GetErrorCode(LLErrorCodeInternal *err)
{
    *err = lastError;
    return 0;
}

int SDACQMP_OpenOperationElectronicsDeviceEx(int flags, int cardType, int id, unsigned address, unsigned pin)
{
    if (id < 1 || id > NUNITS) return fail(__func__, 1, id);
    units[id - 1].open = 1;
    return 0;
}

int SDACQMP_InitializeOperationElectronics(int flags, int id) { return opened(id, __func__) ? 0 : -1; }

int SDACQMP_CloseOperationElectronics(int id)
{
    unit_t *u = opened(id, __func__);
    if (!u) return -1;
    u->open = u->shutter = 0;
    return 0;
}

int SDACQMP_HWConfig_ParaGetHWConfigurationEx2(int res, HWSETTINGS_X *hw, int id)
{
    if (!opened(id, __func__)) return -1;
    hw->ifType = 6; hw->feeType = 1; hw->muxType = 0; hw->numSensorChannels = 1;
    memset(hw->sensor, 0, sizeof hw->sensor);
    hw->sensor[0] = sensor;
    return 0;
}

int SDACQMP_HWConfig_GetSensorParamsEx2(int res, SENSORPARAMS_X *sp, int channel, int id)
{
    if (!opened(id, __func__)) return -1;
    sp->config = sensor;
    memcpy(sp->coeffs.c, sim_wpc, sizeof sim_wpc);
    return 0;
}

int SDACQMP_AllocRawData(int *ch)
{
    for (int i = 1; i < NCHANNELS; i++)
        if (!channelDevice[i]) { channelDevice[i] = -1; *ch = i; return 0; }
    return fail(__func__, 4, 0);
}

int SDACQMP_FreeRawData(int *ch)
{
    if (!allocated(ch)) return fail(__func__, 3, 0);
    channelDevice[*ch] = 0;
    return 0;
}

int SDACQMP_ParaSetMapping(int *ch, int channel, int id)
{
    if (!opened(id, __func__)) return -1;
    if (!allocated(ch)) return fail(__func__, 3, id);
    channelDevice[*ch] = id;
    return 0;
}

int SDACQMP_ParaGetIntegrationTimeLimits(double *low, double *high, int id)
{
    if (!opened(id, __func__)) return -1;
    *low = 3;
    *high = 520000;
    return 0;
}

int SDACQMP_GetStoredIntegrationtime(int *ch, double *it)
{
    unit_t *u = channelUnit(ch, __func__);
    if (!u) return -1;
    *it = u->it_ms;
    return 0;
}

int SDACQMP_ParaSetSensorWorkMode(int flags, int mode, int id) { return opened(id, __func__) ? 0 : -1; }
int SDACQMP_ParaSetDarkCurrentCorrectionMode(int *ch, int mode) { return channelUnit(ch, __func__) ? 0 : -1; }
int SDACQMP_IOSetDigOutput2(int level, int id) { return opened(id, __func__) ? 0 : -1; }

int SDACQMP_ParaSetAverageNumber(int64_t *averages, int id)
{
    unit_t *u = opened(id, __func__);
    if (!u) return -1;
    u->averages = *averages;
    return 0;
}

/* digital output 1 drives the shutter: 1 open, 0 closed */
int SDACQMP_IOSetDigOutput1(int level, int id)
{
    unit_t *u = opened(id, __func__);
    if (!u) return -1;
    u->shutter = level != 0;
    return 0;
}

/* the three ranges: normal up to 6500 ms, extended 1 up to 65000 ms, extended 2 up to 520000 ms */
static int setIntegrationTime(double *ms, double max, int id, const char *func)
{
    unit_t *u = opened(id, func);
    if (!u) return -1;
    *ms = *ms < 3 ? 3 : *ms > max ? max : *ms;
    u->it_ms = *ms;
    return 0;
}
int SDACQMP_ParaSetIntegrationTime(double *ms, int id) { return setIntegrationTime(ms, 6500, id, __func__); }
static int setWholeIntegrationTime(int *ms, double max, int id, const char *func)
{
    double d = *ms;
    int r = setIntegrationTime(&d, max, id, func);
    *ms = (int)d;
    return r;
}
int SDACQMP_ParaSetIntegrationTime2(int *ms, int id) { return setWholeIntegrationTime(ms, 65000, id, __func__); }
int SDACQMP_ParaSetIntegrationTime3(int *ms, int id) { return setWholeIntegrationTime(ms, 520000, id, __func__); }

int SDACQMP_GetSpectra(int id)
{
    unit_t *u = opened(id, __func__);
    if (!u) return -1;
    double light = u->shutter ? SIM_COUNTS_PER_MS * u->it_ms : 0;
    for (int i = 0; i < NSPECTRA; i++) u->data[i] = sim_counts(SIM_DARK, light, i, NSPECTRA);
    return 0;
}

int SDACQMP_GetStoredRawData(int *ch, double *data)
{
    unit_t *u = channelUnit(ch, __func__);
    if (!u) return -1;
    memcpy(data, u->data, sizeof u->data);
    return 0;
}
