/*
 * Stand-in for the native math DLL sMathLibv2.dll, which these machines cannot have.
 * Written from its callers in src/mMath.vb, src/FIR.MinPhaseEq.vb and src/FIR.APFirFilterGen.vb:
 * it builds the FIR filters that cancel the phase of IIR sections (an all-pass correction),
 * truncates them and reports their magnitude error in dB. Built as sMathLibv2.dll.so by the
 * library's build.
 */
#include <math.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#ifndef M_PI
#define M_PI 3.14159265358979323846
#endif

/* In-place radix-2 FFT; the inverse divides by n. */
static void fft(double *re, double *im, int n, int inverse)
{
    int i, j, k, len;
    for (i = 1, j = 0; i < n; i++) {
        int bit = n >> 1;
        for (; j & bit; bit >>= 1)
            j ^= bit;
        j ^= bit;
        if (i < j) {
            double t = re[i]; re[i] = re[j]; re[j] = t;
            t = im[i]; im[i] = im[j]; im[j] = t;
        }
    }
    for (len = 2; len <= n; len <<= 1) {
        double ang = (inverse ? 2 : -2) * M_PI / len;
        for (k = 0; k < len / 2; k++) {
            double wr = cos(ang * k), wi = sin(ang * k);
            for (i = 0; i < n; i += len) {
                double *ar = &re[i + k], *ai = &im[i + k];
                double br = re[i + k + len / 2] * wr - im[i + k + len / 2] * wi;
                double bi = re[i + k + len / 2] * wi + im[i + k + len / 2] * wr;
                re[i + k + len / 2] = *ar - br;
                im[i + k + len / 2] = *ai - bi;
                *ar += br;
                *ai += bi;
            }
        }
    }
    if (inverse)
        for (i = 0; i < n; i++) {
            re[i] /= n;
            im[i] /= n;
        }
}

/* h (n samples): the real filter whose spectrum is exp(-j(phase(k) + 2*pi*k*delay/n)). */
static void filter_for(const double *phase, int delay, int n, double *h)
{
    double *re = calloc(n, sizeof(double)), *im = calloc(n, sizeof(double));
    int k;
    for (k = 0; k <= n / 2; k++) {
        double a = -(phase[k] + 2 * M_PI * k * (double)delay / n);
        re[k] = cos(a);
        im[k] = (k == n / 2) ? 0 : sin(a);
    }
    for (k = n / 2 + 1; k < n; k++) {
        re[k] = re[n - k];
        im[k] = -im[n - k];
    }
    fft(re, im, n, 1);
    memcpy(h, re, n * sizeof(double));
    free(re);
    free(im);
}

/* Largest deviation in dB from a flat 0 dB of y's m-point spectrum, bins 0..m/2. */
static double error_db(const double *y, int len, int m)
{
    double *re = calloc(m, sizeof(double)), *im = calloc(m, sizeof(double)), worst = 0;
    int i;
    for (i = 0; i < len; i++)
        re[i % m] += y[i];
    fft(re, im, m, 0);
    for (i = 0; i <= m / 2; i++) {
        double e = fabs(10 * log10(re[i] * re[i] + im[i] * im[i] + 1e-40));
        if (e > worst)
            worst = e;
    }
    free(re);
    free(im);
    return worst;
}

/* The phase with its group delay limited to max_gd samples, kept real at Nyquist. */
static int limit_delay(const double *phase, const double *drop, int max_gd, int n, double *out)
{
    double limit = 2 * M_PI * max_gd / n, shift;
    int k, npi;
    out[0] = phase[0];
    for (k = 1; k <= n / 2; k++) {
        double d = drop ? drop[k] : phase[k - 1] - phase[k];
        out[k] = out[k - 1] - (d < limit ? d : limit);
    }
    npi = (int)lround(out[n / 2] / M_PI);
    shift = npi * M_PI - out[n / 2];
    for (k = 0; k <= n / 2; k++)
        out[k] += shift * k / (n / 2);
    return npi;
}

void sMathInit(uint32_t *X)
{
    (void)X;
}

int32_t ComputeFilter(double *uTargetPhase, int32_t PeakOffset, int32_t Taps, double *Y, int32_t FftLen)
{
    double *h = malloc(FftLen * sizeof(double));
    int n;
    filter_for(uTargetPhase, PeakOffset, FftLen, h);
    for (n = 0; n < Taps; n++)
        Y[n] = h[n % FftLen];
    free(h);
    return Taps;
}

int32_t ComputeBestFilter(double *uTargetPhase, int32_t Taps, double *Y, double *MaxMagndBError, int32_t FftLen)
{
    double *h = malloc(FftLen * sizeof(double)), energy = 0, best;
    int n, s, start = 0;
    filter_for(uTargetPhase, 0, FftLen, h);
    for (n = 0; n < Taps && n < FftLen; n++)
        energy += h[n] * h[n];
    best = energy;
    for (s = 1; s < FftLen && Taps < FftLen; s++) {
        energy += h[(s + Taps - 1) % FftLen] * h[(s + Taps - 1) % FftLen] - h[s - 1] * h[s - 1];
        if (energy > best) {
            best = energy;
            start = s;
        }
    }
    for (n = 0; n < Taps; n++)
        Y[n] = h[(start + n) % FftLen];
    *MaxMagndBError = error_db(Y, Taps, FftLen);
    free(h);
    return Taps;
}

int32_t ComputeModifiedFilter(double *uTargetPhase, double *uTargetPhaseDiff, int32_t MaxGdSamples, int32_t Taps, double *Y,
                              double *MaxMagndBError, int32_t *nPiShift, int32_t FftLen)
{
    double *phase = malloc((FftLen / 2 + 1) * sizeof(double)), *h = malloc(FftLen * sizeof(double));
    int n;
    *nPiShift = limit_delay(uTargetPhase, uTargetPhaseDiff, MaxGdSamples, FftLen, phase);
    filter_for(phase, MaxGdSamples, FftLen, h);
    for (n = 0; n < Taps; n++)
        Y[n] = h[n % FftLen];
    *MaxMagndBError = error_db(Y, Taps, FftLen);
    free(phase);
    free(h);
    return Taps;
}

void ComputeEq(double *uTargetPhase, double *Y, int32_t FftLen)
{
    filter_for(uTargetPhase, 0, FftLen, Y);
}

void ComputeModifiedEq(double *uTargetPhase, double *Y, int32_t MaxGdSamples, int32_t FftLen)
{
    double *phase = malloc((FftLen / 2 + 1) * sizeof(double));
    limit_delay(uTargetPhase, NULL, MaxGdSamples, FftLen, phase);
    filter_for(phase, 0, FftLen, Y);
    free(phase);
}

int32_t TruncateEq(double *X, double *Y, int32_t Taps, int32_t Latency, double *MaxMagndBError, int32_t xFftLen, int32_t yFftLen)
{
    int n;
    for (n = 0; n < Taps; n++)
        Y[n] = X[((n - Latency) % xFftLen + xFftLen) % xFftLen];
    *MaxMagndBError = error_db(Y, Taps, yFftLen);
    return Taps;
}
