/*
 * Stand-in, not the real library: ObraTor.dll, the math library that Form1 in
 * 003_WindowsApplication1 calls, built by gcc into libObraTor.so. Only the functions that Form1
 * calls, with its structures laid out field for field; each computes from the spectrum it is
 * given. Integrals are trapezoids over the spectrum's own wavelengths (nm), with the CIE 1931
 * 2-degree colour-matching functions interpolated there.
 * SpectralAnalysis_RadiantFlux fills only radiantFlux and CCT.Kelvin: the colour rendering index
 * (CRI.Ra) would need the CIE test-colour samples and reference illuminants, so it stays 0, as do
 * the other fields.
 */
#include <math.h>
#include <stdint.h>
#include <string.h>

typedef struct { double dC[5]; } StrSENSORCOEFFS_X;
typedef struct { float X, Y, Z; } StrTriStim;
typedef struct { float x, y, z; } Strciexyz;
typedef struct { float u, v; } Struv;
typedef struct { float radiance, irradiance, luminousFlux, photonFlux; } StrRadiometric;
typedef struct { float NewAmplitudes[1024]; } StrNA;
typedef struct { float mean, averagedeviation, standarddeviation, variance, skewness, kurtosis; } typ_moments;
typedef struct { float Kelvin, InverseMilliKelvin, MPCD, Duv, Duv_u, Duv_v; } typ_CCTAnalysis;
typedef struct { float L_star, a_star, b_star; } typ_Lab;
typedef struct { float L_star, u_star, v_star; } typ_Luv;
typedef struct { float R[16]; float Ra; int32_t warnings[5]; } tCRI;
typedef struct {
    float radiantFlux, photons, luminousFlux_lumen;
    typ_moments stats;
    float peakWavelength, peakWavelengthCentroid, peakWavelengthPolyFit, peakWavelengthGaussian;
    float peakWavelengthPoly2ndOrder, dominantWL;
    Strciexyz dominantWLChromaticityXY;
    float FWHM;
    StrTriStim TristimulusXYZ1931, TristimulusXYZ1964;
    Strciexyz CIE1931_2deg, CIE1931_10deg;
    Struv CIE1960_UCS, CIE1976_UCS;
    typ_Luv CIE1976_Luv_2deg, CIE1976_Luv_10deg;
    typ_Lab CIE1976_Lab_2deg, CIE1976_Lab_10deg;
    typ_CCTAnalysis CCT;
    tCRI CRI;
    float colorPurity;
} t_RadiantFluxAnalysis;

/* CIE 1931 2-degree colour-matching functions x, y, z from 380 nm to 780 nm in 5 nm steps */
#define CMF_START 380
#define CMF_STEP 5
#define CMF_N 81
static const double cmf[CMF_N][3] = {
    {0.001368, 0.000039, 0.006450}, /* 380 */
    {0.002236, 0.000064, 0.010550}, /* 385 */
    {0.004243, 0.000120, 0.020050}, /* 390 */
    {0.007650, 0.000217, 0.036210}, /* 395 */
    {0.014310, 0.000396, 0.067850}, /* 400 */
    {0.023190, 0.000640, 0.110200}, /* 405 */
    {0.043510, 0.001210, 0.207400}, /* 410 */
    {0.077630, 0.002180, 0.371300}, /* 415 */
    {0.134380, 0.004000, 0.645600}, /* 420 */
    {0.214770, 0.007300, 1.039050}, /* 425 */
    {0.283900, 0.011600, 1.385600}, /* 430 */
    {0.328500, 0.016840, 1.622960}, /* 435 */
    {0.348280, 0.023000, 1.747060}, /* 440 */
    {0.348060, 0.029800, 1.782600}, /* 445 */
    {0.336200, 0.038000, 1.772110}, /* 450 */
    {0.318700, 0.048000, 1.744100}, /* 455 */
    {0.290800, 0.060000, 1.669200}, /* 460 */
    {0.251100, 0.073900, 1.528100}, /* 465 */
    {0.195360, 0.090980, 1.287640}, /* 470 */
    {0.142100, 0.112600, 1.041900}, /* 475 */
    {0.095640, 0.139020, 0.812950}, /* 480 */
    {0.057950, 0.169300, 0.616200}, /* 485 */
    {0.032010, 0.208020, 0.465180}, /* 490 */
    {0.014700, 0.258600, 0.353300}, /* 495 */
    {0.004900, 0.323000, 0.272000}, /* 500 */
    {0.002400, 0.407300, 0.212300}, /* 505 */
    {0.009300, 0.503000, 0.158200}, /* 510 */
    {0.029100, 0.608200, 0.111700}, /* 515 */
    {0.063270, 0.710000, 0.078250}, /* 520 */
    {0.109600, 0.793200, 0.057250}, /* 525 */
    {0.165500, 0.862000, 0.042160}, /* 530 */
    {0.225750, 0.914850, 0.029840}, /* 535 */
    {0.290400, 0.954000, 0.020300}, /* 540 */
    {0.359700, 0.980300, 0.013400}, /* 545 */
    {0.433450, 0.994950, 0.008750}, /* 550 */
    {0.512050, 1.000000, 0.005750}, /* 555 */
    {0.594500, 0.995000, 0.003900}, /* 560 */
    {0.678400, 0.978600, 0.002750}, /* 565 */
    {0.762100, 0.952000, 0.002100}, /* 570 */
    {0.842500, 0.915400, 0.001800}, /* 575 */
    {0.916300, 0.870000, 0.001650}, /* 580 */
    {0.978600, 0.816300, 0.001400}, /* 585 */
    {1.026300, 0.757000, 0.001100}, /* 590 */
    {1.056700, 0.694900, 0.001000}, /* 595 */
    {1.062200, 0.631000, 0.000800}, /* 600 */
    {1.045600, 0.566800, 0.000600}, /* 605 */
    {1.002600, 0.503000, 0.000340}, /* 610 */
    {0.938400, 0.441200, 0.000240}, /* 615 */
    {0.854450, 0.381000, 0.000190}, /* 620 */
    {0.751400, 0.321000, 0.000100}, /* 625 */
    {0.642400, 0.265000, 0.000050}, /* 630 */
    {0.541900, 0.217000, 0.000030}, /* 635 */
    {0.447900, 0.175000, 0.000020}, /* 640 */
    {0.360800, 0.138200, 0.000010}, /* 645 */
    {0.283500, 0.107000, 0.000000}, /* 650 */
    {0.218700, 0.081600, 0.000000}, /* 655 */
    {0.164900, 0.061000, 0.000000}, /* 660 */
    {0.121200, 0.044580, 0.000000}, /* 665 */
    {0.087400, 0.032000, 0.000000}, /* 670 */
    {0.063600, 0.023200, 0.000000}, /* 675 */
    {0.046770, 0.017000, 0.000000}, /* 680 */
    {0.032900, 0.011920, 0.000000}, /* 685 */
    {0.022700, 0.008210, 0.000000}, /* 690 */
    {0.015840, 0.005723, 0.000000}, /* 695 */
    {0.011359, 0.004102, 0.000000}, /* 700 */
    {0.008111, 0.002929, 0.000000}, /* 705 */
    {0.005790, 0.002091, 0.000000}, /* 710 */
    {0.004109, 0.001484, 0.000000}, /* 715 */
    {0.002899, 0.001047, 0.000000}, /* 720 */
    {0.002049, 0.000740, 0.000000}, /* 725 */
    {0.001440, 0.000520, 0.000000}, /* 730 */
    {0.001000, 0.000361, 0.000000}, /* 735 */
    {0.000690, 0.000249, 0.000000}, /* 740 */
    {0.000476, 0.000172, 0.000000}, /* 745 */
    {0.000332, 0.000120, 0.000000}, /* 750 */
    {0.000235, 0.000085, 0.000000}, /* 755 */
    {0.000166, 0.000060, 0.000000}, /* 760 */
    {0.000117, 0.000042, 0.000000}, /* 765 */
    {0.000083, 0.000030, 0.000000}, /* 770 */
    {0.000059, 0.000021, 0.000000}, /* 775 */
    {0.000042, 0.000015, 0.000000}, /* 780 */
};

/* colour-matching function k (0 x, 1 y, 2 z) at wavelength wl, 0 outside the table */
static double cmfAt(double wl, int k)
{
    double t = (wl - CMF_START) / CMF_STEP;
    if (t < 0 || t > CMF_N - 1) return 0;
    int i = (int)t;
    if (i == CMF_N - 1) return cmf[i][k];
    return cmf[i][k] + (t - i) * (cmf[i + 1][k] - cmf[i][k]);
}

/* weight of a point in an integral: 0 none, 1 to 3 a colour-matching function, 4 the wavelength */
static double weight(double wl, int w) { return w == 0 ? 1 : w == 4 ? wl : cmfAt(wl, w - 1); }

static double integrate(const float *wl, const float *data, int n, int w)
{
    double sum = 0;
    for (int i = 1; i < n; i++)
        sum += (data[i - 1] * weight(wl[i - 1], w) + data[i] * weight(wl[i], w)) / 2 * (wl[i] - wl[i - 1]);
    return sum;
}

double WavelengthForPixelFromPolyCal(const StrSENSORCOEFFS_X *coefficients, int order, double pixel)
{
    double wl = 0;
    for (int i = order; i >= 0; i--) wl = wl * pixel + coefficients->dC[i];
    return wl;
}

int CalcTristimulusXYZ1931_2(const float *wl, const float *data, int n, StrTriStim *tri)
{
    if (n < 2) return 0;
    tri->X = (float)(100 * integrate(wl, data, n, 1));
    tri->Y = (float)(100 * integrate(wl, data, n, 2));
    tri->Z = (float)(100 * integrate(wl, data, n, 3));
    return 1;
}

int TristimulusXYZTOCIE1931xyz(const StrTriStim *tri, Strciexyz *xyz)
{
    double sum = (double)tri->X + tri->Y + tri->Z;
    if (sum == 0) return 0;
    xyz->x = (float)(tri->X / sum);
    xyz->y = (float)(tri->Y / sum);
    xyz->z = (float)(tri->Z / sum);
    return 1;
}

int TristimulusXYZToUCS1976uv(const StrTriStim *tri, Struv *uv)
{
    double d = (double)tri->X + 15.0 * tri->Y + 3.0 * tri->Z;
    if (d == 0) return 0;
    uv->u = (float)(4 * tri->X / d);
    uv->v = (float)(9 * tri->Y / d);
    return 1;
}

float GetPeakWavelength2(const float *wl, const float *data, int n, int *index)
{
    *index = 0;
    for (int i = 1; i < n; i++)
        if (data[i] > data[*index]) *index = i;
    return n > 0 ? wl[*index] : 0;
}

/* Where the line from the illuminant through the stimulus leaves the spectral locus; 1 when it
 * meets the locus, 0 when it meets the purple line (or stimulus and illuminant coincide). */
int DominantWavelength2(const Strciexyz *stimulus, const Strciexyz *illuminant, Strciexyz *domWLxy, float *dominantWL)
{
    double dx = stimulus->x - illuminant->x, dy = stimulus->y - illuminant->y;
    if (dx == 0 && dy == 0) return 0;
    for (int k = 0; k < CMF_N; k++) {         /* segment k to k + 1; the last one is the purple line */
        const double *a = cmf[k], *b = cmf[(k + 1) % CMF_N];
        double ax = a[0] / (a[0] + a[1] + a[2]), ay = a[1] / (a[0] + a[1] + a[2]);
        double ex = b[0] / (b[0] + b[1] + b[2]) - ax, ey = b[1] / (b[0] + b[1] + b[2]) - ay;
        double det = ex * dy - ey * dx;
        if (fabs(det) < 1e-12) continue;
        double wx = ax - illuminant->x, wy = ay - illuminant->y;
        double t = (ex * wy - ey * wx) / det;  /* along the line from the illuminant */
        double s = (dx * wy - dy * wx) / det;  /* along the segment */
        if (t <= 0 || s < 0 || s > 1) continue;
        domWLxy->x = (float)(illuminant->x + t * dx);
        domWLxy->y = (float)(illuminant->y + t * dy);
        domWLxy->z = 1 - domWLxy->x - domWLxy->y;
        if (k == CMF_N - 1) return 0;
        *dominantWL = (float)(CMF_START + CMF_STEP * (k + s));
        return 1;
    }
    return 0;
}

/* For each wavelength in wlb, the value at the nearest wavelength of wla when it lies within
 * 0.0001 nm, else the polynomial through up to seven points around that nearest one (Neville);
 * -1 when either side has fewer than 4 points. */
int Interpolate2(const float *wla, const float *ya, int na, const float *wlb, StrNA *yb, int nb)
{
    if (na < 4 || nb < 4 || nb > 1024) return -1;
    for (int i = 0; i < nb; i++) {
        int near = 0;
        for (int j = 1; j < na; j++)
            if (fabs(wlb[i] - wla[j]) < fabs(wlb[i] - wla[near])) near = j;
        if (fabs(wlb[i] - wla[near]) < 0.0001) { yb->NewAmplitudes[i] = ya[near]; continue; }
        int n1 = near - 3 < 0 ? 0 : near - 3, n2 = near + 3 < na ? near + 3 : na - 1;
        double p[7];
        for (int k = n1; k <= n2; k++) p[k - n1] = ya[k];
        for (int m = 1; m <= n2 - n1; m++)
            for (int k = n1; k <= n2 - m; k++)
                p[k - n1] = ((wlb[i] - wla[k + m]) * p[k - n1] + (wla[k] - wlb[i]) * p[k - n1 + 1]) / (wla[k] - wla[k + m]);
        yb->NewAmplitudes[i] = (float)p[0];
    }
    return 1;
}

int RadiometryCalc2(const float *wl, const float *data, int n, StrRadiometric *r)
{
    const double h = 6.62607015e-34, c = 299792458.0;
    if (n < 2) return 0;
    r->irradiance = r->radiance = (float)integrate(wl, data, n, 0);
    r->luminousFlux = (float)(683 * integrate(wl, data, n, 2));
    r->photonFlux = (float)(integrate(wl, data, n, 4) * 1e-9 / (h * c));
    return 1;
}

int SpectralAnalysis_RadiantFlux(const float *wl, const float *data, int n, int dwlWhichBar, const Strciexyz *dwlciexyz,
                                 int illuminant, const float *r15wl, const float *r15weights, int r15n,
                                 const float *r16wl, const float *r16weights, int r16n, t_RadiantFluxAnalysis *out)
{
    if (n < 2) return 0;
    memset(out, 0, sizeof *out);
    out->radiantFlux = (float)integrate(wl, data, n, 0);
    double m = (dwlciexyz->x - 0.3320) / (0.1858 - dwlciexyz->y); /* McCamy */
    out->CCT.Kelvin = (float)(((449 * m + 3525) * m + 6823.3) * m + 5520.33);
    return 1;
}
