/*
 * Stand-in, not a real driver: the simulated light that the device stand-ins in this folder
 * (DCamUSB.c, Legacy1220Radoma.c, sdacq32mp.c, GSDACQ.c) return. Deterministic, no noise.
 */
#ifndef SPECTROMETER_H
#define SPECTROMETER_H
#include <math.h>

#define SIM_DARK 500.0          /* counts with no light */
#define SIM_COUNTS_PER_MS 2000.0 /* counts per ms of integration at the peak of the shape, gain 1 */

/* wavelength polynomial of the simulated GS units: about 345 nm at pixel 0, 0.6 nm per pixel */
static const double sim_wpc[5] = { 345.0, 0.60, -2.0e-5, 2.1e-9, 0.0 };

/* smooth spectral shape at position x (0 to 1 along the sensor): a narrow blue peak and a broad hump */
static double sim_shape(double x)
{
    double a = (x - 0.18) / 0.025, b = (x - 0.40) / 0.10;
    return 0.55 * exp(-a * a) + exp(-b * b);
}

/* counts of pixel i of n: the dark level, plus, when light > 0, light counts at the peak times the shape; 16 bits */
static double sim_counts(double dark, double light, int i, int n)
{
    double c = dark + light * sim_shape((double)i / (n - 1));
    return c < 0 ? 0 : c > 65535 ? 65535 : floor(c);
}
#endif
