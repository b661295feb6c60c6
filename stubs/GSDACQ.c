/*
 * Stand-in, not the real driver: the GSDACQ functions of GS1290_Radoma.dll (Legacy1290Class) and
 * of GSUSB2SensorInterface.dll (Form1 in 003_WindowsApplication1). Built twice by gcc into
 * libGS1290_Radoma.so and, with -DVB_TAIL, into libGSUSB2SensorInterface.so: the program's
 * StrGSDACQ has four more fields before ShutterLockedOpen.
 * It simulates a spectrometer with 1024 active pixels, deterministically: a scan gives the dark
 * level plus, while the shutter is open, light in proportion to the integration time
 * (spectrometer.h). Devices 0 and 1 can be opened, from any of 8 units. Integration times are
 * in ms. CompleteScan3 does not average and applies neither the filter widths nor the defective
 * pixel list, which Form1 leaves at 1, 0 and Nothing. Functions answer an unopened unit with a
 * value other than 1 (0 from GSDACQSetIntegrationTime).
 */
#include <stdint.h>
#include <string.h>
#include <unistd.h>
#include "spectrometer.h"

#define NUNITS 8
#define ACTIVE_LENGTH 1024
#define SENSOR_LENGTH 1044
#define MAXDEFECTIVEPIXELS 20
#define ERR_NOT_OPEN -1

typedef struct {
    int32_t IF_type, IB_type, FEE_type, MUX_type, SENSOR_number;
    int32_t SENSOR_type[8], SENSOR_length[8], SENSOR_rows[8];
} HWSETTINGSTYPE_EXT;
typedef struct { int16_t type, length, binAreas, physRows; } SENSORCONFIG_X;
typedef struct { double c[5]; } SENSORCOEFFS_X;
typedef struct { int32_t size; SENSORCONFIG_X config; int32_t reserved; SENSORCOEFFS_X coeffs; } SENSORPARAMS_X;
typedef struct { float mean, averagedeviation, standarddeviation, variance, skewness, kurtosis; } typ_moments;
typedef struct { float min, max, mean; } typ_arraystats_basic;
typedef struct {
    int32_t OnLine, Channel_ID[1], l_device, Averages, ArrayActiveLength;
    double IntegrationTime_ms;
    int32_t WorkMode, Channels, TimeoutPC_milliseconds;
    int32_t DigitalInput1, DigitalInput2, DigitalInput3, DigitalOutput1, DigitalOutput2, DigitalOutput3;
    HWSETTINGSTYPE_EXT HWSettings_Ext;
    SENSORPARAMS_X spdata;
    double IntegrationTimeLimits_ms[2];
    int32_t IntensityLimits_counts[2];
    double PixelNumber[2048], SpectralScanData[2048], DarkCurrentData[2048];
#ifdef VB_TAIL
    typ_moments SpectralScanMoments;
    typ_arraystats_basic SpectralStats;
    typ_moments DarkCurrentMoments;
    typ_arraystats_basic DarkCurrentStats;
#endif
    int32_t ShutterLockedOpen;
} StrGSDACQ;

typedef struct { int shutter; StrGSDACQ s; } unit_t;

static unit_t units[NUNITS] = { [0 ... NUNITS - 1] = { .s = { .l_device = -1 } } };
static int active;

static unit_t *opened(void) { return units[active].s.OnLine ? &units[active] : NULL; }

void GSDACQInitSettings(void)
{
    StrGSDACQ *s = &units[active].s;
    int online = s->OnLine, device = s->l_device;
    memset(s, 0, sizeof *s);
    s->OnLine = online;
    s->l_device = device;
    s->Averages = s->Channels = 1;
    s->ArrayActiveLength = ACTIVE_LENGTH;
    s->IntegrationTime_ms = 10;
    s->IntegrationTimeLimits_ms[0] = 3;
    s->IntegrationTimeLimits_ms[1] = 65000;
    s->IntensityLimits_counts[1] = 65535;
    for (int i = 0; i < ACTIVE_LENGTH; i++) s->PixelNumber[i] = i;
}

void GSDACQSetActiveUnit(int unit) { if (unit >= 0 && unit < NUNITS) active = unit; }
int GSDACQSetDeviceID(int device) { units[active].s.l_device = device; return 1; }
int GSDACQSetErrors(int enable) { return 1; }
int GSDACQGetArrayActiveLength(void) { return ACTIVE_LENGTH; }

int GSDACQSetDllId(int unit, int device)
{
    if (unit < 0 || unit >= NUNITS) return 0;
    units[unit].s.l_device = device;
    return 1;
}

int GSDACQOpenComm(int useDefaults)
{
    StrGSDACQ *s = &units[active].s;
    if (s->l_device != 0 && s->l_device != 1) return ERR_NOT_OPEN;
    s->OnLine = 1;
    s->spdata.config = (SENSORCONFIG_X){ 1, SENSOR_LENGTH, 1, 1 };
    memcpy(s->spdata.coeffs.c, sim_wpc, sizeof sim_wpc);
    return 1;
}

int GSDACQCloseComm(void)
{
    units[active].s.OnLine = 0;
    units[active].shutter = 0;
    return 1;
}

int GSDACQOnLine(void) { return opened() ? 1 : 0; }

int GSDACQGetHardwareSettings(int channel)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    HWSETTINGSTYPE_EXT *hw = &u->s.HWSettings_Ext;
    hw->IF_type = 6;
    hw->SENSOR_number = 1;
    hw->SENSOR_type[0] = 1;
    hw->SENSOR_length[0] = SENSOR_LENGTH;
    hw->SENSOR_rows[0] = 1;
    return 1;
}

void GSDACQGetInternalSettings(int unit, StrGSDACQ *settings)
{
    if (unit >= 0 && unit < NUNITS) *settings = units[unit].s;
}

float GSDACQSetIntegrationTime(float ms)
{
    unit_t *u = opened();
    if (!u) return 0;
    const double *limits = u->s.IntegrationTimeLimits_ms;
    u->s.IntegrationTime_ms = ms < limits[0] ? limits[0] : ms > limits[1] ? limits[1] : ms;
    return (float)u->s.IntegrationTime_ms;
}

int GSDACQGetIntegrationTime(float *current, float *max, float *min)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    *current = (float)u->s.IntegrationTime_ms;
    *max = (float)u->s.IntegrationTimeLimits_ms[1];
    *min = (float)u->s.IntegrationTimeLimits_ms[0];
    return 1;
}

int GSDACQFlagLockShutterOpen(int lock) { units[active].s.ShutterLockedOpen = lock; return 1; }

/* position 0 closes, 1 opens, 2 leaves it; a locked shutter stays where it is */
static int moveShutter(unit_t *u, int position, int delay_ms)
{
    if (u->s.ShutterLockedOpen || (position != 0 && position != 1)) return 0;
    if (u->shutter != position && delay_ms > 0) usleep(delay_ms * 1000);
    u->shutter = position;
    return 1;
}

int GSDACQShutter(int position)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    return moveShutter(u, position, 0);
}

static void scan(unit_t *u, double *data)
{
    double light = u->shutter ? SIM_COUNTS_PER_MS * u->s.IntegrationTime_ms : 0;
    for (int i = 0; i < ACTIVE_LENGTH; i++) data[i] = sim_counts(SIM_DARK, light, i, ACTIVE_LENGTH);
}

int GSDACQSpectralScan(int position, int channel, int delay_ms)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    moveShutter(u, position, delay_ms);
    scan(u, u->s.SpectralScanData);
    return 1;
}

static void minmax(const double *data, double *min, double *max)
{
    *min = *max = data[0];
    for (int i = 1; i < ACTIVE_LENGTH; i++) {
        if (data[i] < *min) *min = data[i];
        if (data[i] > *max) *max = data[i];
    }
}

/* dark scan first when backgroundSubtract is 1, then a scan with the shutter open, less the dark */
static void completeScan(unit_t *u, int backgroundSubtract, int delay_ms)
{
    double *data = u->s.SpectralScanData, *dark = u->s.DarkCurrentData;
    if (backgroundSubtract == 1) {
        moveShutter(u, 0, delay_ms);
        scan(u, dark);
    }
    moveShutter(u, 1, delay_ms);
    scan(u, data);
    if (backgroundSubtract == 1)
        for (int i = 0; i < ACTIVE_LENGTH; i++) data[i] -= dark[i];
}

int GSDACQCompleteScan3(int backgroundSubtract, int averages, int delay_ms, int broadbandFilterWidth,
                        int bandlimitedFilterWidth, int boxCarWidth, const int32_t *defectivePixelList,
                        double *minBkgnd, double *maxBkgnd, double *minScan, double *maxScan)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    completeScan(u, backgroundSubtract, delay_ms);
    *minBkgnd = *maxBkgnd = 0;
    if (backgroundSubtract == 1) minmax(u->s.DarkCurrentData, minBkgnd, maxBkgnd);
    minmax(u->s.SpectralScanData, minScan, maxScan);
    return 1;
}

static int defective(const int32_t *list, int pixel)
{
    for (int i = 0; list && i < MAXDEFECTIVEPIXELS; i++)
        if (list[i] == pixel) return 1;
    return 0;
}

/* scans and rescales the integration time until the peak over startPixel..endPixel is at targetCounts */
int GSDACQAutoIntegrationTime4(float targetIntTime_ms, int targetCounts, int backgroundSubtract, int delay_ms,
                               int startPixel, int endPixel, const int32_t *defectivePixelList, float *newIntegrationTime)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    if (startPixel < 0 || endPixel >= ACTIVE_LENGTH || endPixel < startPixel || targetCounts <= 0) return -2;
    double *limits = u->s.IntegrationTimeLimits_ms, it = targetIntTime_ms;
    for (int t = 0; t < 20; t++) {
        it = it < limits[0] ? limits[0] : it > limits[1] ? limits[1] : it;
        u->s.IntegrationTime_ms = it;
        completeScan(u, backgroundSubtract, delay_ms);
        double peak = 0;
        for (int i = startPixel; i <= endPixel; i++)
            if (!defective(defectivePixelList, i) && u->s.SpectralScanData[i] > peak) peak = u->s.SpectralScanData[i];
        if (peak <= 0) return -3;
        double next = peak >= 65535 - SIM_DARK ? it / 2 : it * targetCounts / peak;
        if (fabs(next - it) < 0.001 * it || (next < it && it == limits[0]) || (next > it && it == limits[1])) break;
        it = next;
    }
    *newIntegrationTime = (float)it;
    return 1;
}

int GSDACQGetWavelengthPolyCoefficients(double *coefficients)
{
    unit_t *u = opened();
    if (!u) return ERR_NOT_OPEN;
    memcpy(coefficients, u->s.spdata.coeffs.c, sizeof u->s.spdata.coeffs.c);
    return 1;
}
