/*
 * sDSPv2.c - stand-in for sDSPv2.dll, the maker's native Windows DSP library, which cannot be had
 * here. It holds only the 28 exports that AEQ.vb and mDSP's two Fast smoothing wrappers call, each
 * doing the real computation that ../shared/sDSPv2-exports.md describes. The FFTs hand on to FFTW;
 * its planner is not thread-safe, so plans are made and destroyed under one mutex.
 *
 * Build: gcc -O2 -shared -fPIC -o libsDSPv2.dll.so sDSPv2.c -lfftw3 -lm -lpthread
 */
#include <math.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>
#include <fftw3.h>

#define EXPORT __attribute__((visibility("default")))

static pthread_mutex_t plan_lock = PTHREAD_MUTEX_INITIALIZER;

/* out[0..N/2] = forward FFT of in[0..n_in-1] zero-padded to N. */
static void r2c(const double *in, int n_in, int N, fftw_complex *out)
{
    double *buf = fftw_malloc(sizeof(double) * N);
    fftw_complex *spec = fftw_malloc(sizeof(fftw_complex) * (N / 2 + 1));
    if (n_in > N) n_in = N;
    memcpy(buf, in, sizeof(double) * n_in);
    memset(buf + n_in, 0, sizeof(double) * (N - n_in));
    pthread_mutex_lock(&plan_lock);
    fftw_plan p = fftw_plan_dft_r2c_1d(N, buf, spec, FFTW_ESTIMATE);
    pthread_mutex_unlock(&plan_lock);
    fftw_execute(p);
    memcpy(out, spec, sizeof(fftw_complex) * (N / 2 + 1));
    pthread_mutex_lock(&plan_lock);
    fftw_destroy_plan(p);
    pthread_mutex_unlock(&plan_lock);
    fftw_free(buf);
    fftw_free(spec);
}

/* out[0..N-1] = inverse FFT of the N/2+1 bins in, divided by N. */
static void c2r(const fftw_complex *in, int N, double *out)
{
    fftw_complex *spec = fftw_malloc(sizeof(fftw_complex) * (N / 2 + 1));
    double *buf = fftw_malloc(sizeof(double) * N);
    pthread_mutex_lock(&plan_lock);
    fftw_plan p = fftw_plan_dft_c2r_1d(N, spec, buf, FFTW_ESTIMATE);
    pthread_mutex_unlock(&plan_lock);
    memcpy(spec, in, sizeof(fftw_complex) * (N / 2 + 1));
    fftw_execute(p);
    for (int i = 0; i < N; i++) out[i] = buf[i] / N;
    pthread_mutex_lock(&plan_lock);
    fftw_destroy_plan(p);
    pthread_mutex_unlock(&plan_lock);
    fftw_free(buf);
    fftw_free(spec);
}

static double db(double x)
{
    x = fabs(x);
    return 20.0 * log10(x < 1e-10 ? 1e-10 : x);
}

static double wrap(double x)
{
    double y = fmod(x, 2.0 * M_PI);
    if (y > M_PI) y -= 2.0 * M_PI;
    if (y <= -M_PI) y += 2.0 * M_PI;
    return y;
}

static double lg(double f) { return log10(f < 1.0 ? 1.0 : f); }

/* ---- bells: mUtils.ComputeBellCoef and ComputeBellMagn at a given rate ---- */
typedef struct { double a1, a2, b0, b1, b2; } bell_t;

static double interpolate_bell_q(double Q, double gain)
{
    double y = fabs(gain), v = y - 3.0, m = 1.9799 - 0.19327634 * v;
    v *= (y - 6.0);
    m += 0.01610636 * v;
    v *= (y - 9.0);
    m -= 0.00052378412 * v;
    v *= (y - 12.0);
    m -= 0.000032736507 * v;
    return Q * (m > 1.9799 ? 1.9799 : m);
}

static bell_t bell_coef(double fc, double gain, double Q, double fs)
{
    bell_t c;
    double t = tan(M_PI / fs * fc), t1 = 1.0 + t * t, t2 = t / interpolate_bell_q(Q, gain);
    double t3 = pow(10.0, fabs(gain) * 0.05), a;
    if (gain < 0) {
        a = 1.0 / (t1 + t2 * t3);
        c.a2 = (t1 - t2 * t3) * a;
        c.b0 = (t1 + t2) * a;
        c.b2 = (t1 - t2) * a;
    } else {
        a = 1.0 / (t1 + t2);
        c.a2 = (t1 - t2) * a;
        c.b0 = (t1 + t2 * t3) * a;
        c.b2 = (t1 - t2 * t3) * a;
    }
    c.a1 = c.b1 = 2.0 * (t1 - 2.0) * a;
    return c;
}

/* dB of the bell at a point whose sin^2(w/2) is s, powers floored as db() floors magnitudes */
static double bell_db(const bell_t *c, double s)
{
    double n = (c->b0 + c->b1 + c->b2) * 0.5, d = (1.0 + c->a1 + c->a2) * 0.5;
    n = n * n - s * (4.0 * c->b0 * c->b2 * (1.0 - s) + c->b1 * (c->b0 + c->b2));
    d = d * d - s * (4.0 * c->a2 * (1.0 - s) + c->a1 * (1.0 + c->a2));
    return 10.0 * log10(n < 1e-20 ? 1e-20 : n) - 10.0 * log10(d < 1e-20 ? 1e-20 : d);
}

static bell_t bell_idx(int freq, int gidx, int qidx, int fs)
{
    return bell_coef(freq, (gidx - 30) * 0.5, 0.5 * pow(2.0, qidx / 10.0), fs);
}

/* ---- exports ---- */
EXPORT void sDspInit(unsigned int *X) { (void)X; }

EXPORT int NextNumPowerOfTwo(int X)
{
    int p = 1;
    while (p < X) p <<= 1;
    return p;
}

EXPORT void FreqLog(double *X, double *Y, int N)
{
    for (int i = 0; i < N; i++) Y[i] = lg(X[i]);
}

EXPORT void LinTodB(double *X, double *Y, int N)
{
    for (int i = 0; i < N; i++) Y[i] = db(X[i]);
}

EXPORT void FFTShift(double *X, double *Y, int N)
{
    double *t = malloc(sizeof(double) * N);
    for (int i = 0; i < N; i++) t[i] = X[(i + N / 2) % N];
    memcpy(Y, t, sizeof(double) * N);
    free(t);
}

EXPORT int FindPeakIdx(double *X, int N)
{
    int k = 0;
    for (int i = 1; i < N; i++)
        if (fabs(X[i]) > fabs(X[k])) k = i;
    return k;
}

EXPORT void TukeyWin(double *X, int NL, int NR, double Taper)
{
    int a = (int)lround(Taper * NL), b = (int)lround(Taper * NR);
    for (int i = 0; i < a; i++) X[i] *= 0.5 * (1.0 - cos(M_PI * i / a));
    for (int j = 0; j < b; j++) X[NL + NR - j] *= 0.5 * (1.0 - cos(M_PI * j / b));
}

static void spectrum(const fftw_complex *s, int n, double *magn, double *magndb, double *phase)
{
    for (int k = 0; k < n; k++) {
        double m = hypot(s[k][0], s[k][1]);
        if (magn) magn[k] = m;
        if (magndb) magndb[k] = db(m);
        if (phase) phase[k] = atan2(s[k][1], s[k][0]);
    }
}

EXPORT void fdComputeIr(double *X1, int xLen1, double *X2, int xLen2, int FullFftLen, int NormStartFreq,
                        int NormEndFreq, double *Y, double *YMagn, double *YMagndB, double *YPhase, int YFftLen, int Fs)
{
    int N = FullFftLen, H = N / 2 + 1, cLen = xLen1 + xLen2 - 1, M = YFftLen / 2 + 1;
    fftw_complex *a = fftw_malloc(sizeof(fftw_complex) * H), *b = fftw_malloc(sizeof(fftw_complex) * H);
    double *c = malloc(sizeof(double) * N);
    r2c(X1, xLen1, N, a);
    r2c(X2, xLen2, N, b);
    for (int k = 0; k < H; k++) {
        double re = a[k][0] * b[k][0] - a[k][1] * b[k][1], im = a[k][0] * b[k][1] + a[k][1] * b[k][0];
        a[k][0] = re;
        a[k][1] = im;
    }
    c2r(a, N, c);
    for (int k = 0; k < YFftLen; k++) {
        int idx = k < YFftLen / 2 ? xLen2 - 1 + k : xLen2 - 1 - (YFftLen - k);
        Y[k] = (idx >= 0 && idx < cLen && idx < N) ? c[idx] : 0.0;
    }
    fftw_complex *s = fftw_malloc(sizeof(fftw_complex) * M);
    r2c(Y, YFftLen, YFftLen, s);
    spectrum(s, M, YMagn, YMagndB, YPhase);
    double sum = 0;
    int cnt = 0;
    for (int k = 0; k < M; k++) {
        double f = (double)k * Fs / YFftLen;
        if (f >= NormStartFreq && f <= NormEndFreq) { sum += YMagndB[k]; cnt++; }
    }
    double g = cnt ? pow(10.0, -(sum / cnt) / 20.0) : 1.0;
    for (int k = 0; k < YFftLen; k++) Y[k] *= g;
    for (int k = 0; k < M; k++) { s[k][0] *= g; s[k][1] *= g; }
    spectrum(s, M, YMagn, YMagndB, YPhase);
    fftw_free(a);
    fftw_free(b);
    fftw_free(s);
    free(c);
}

EXPORT void rFFT(double *X, int xLen, double *Y, int N, int doHalf)
{
    fftw_complex *s = fftw_malloc(sizeof(fftw_complex) * (N / 2 + 1));
    r2c(X, xLen, N, s);
    for (int k = 0; k <= N / 2; k++) { Y[2 * k] = s[k][0]; Y[2 * k + 1] = s[k][1]; }
    if (!doHalf)
        for (int k = N / 2 + 1; k < N; k++) { Y[2 * k] = s[N - k][0]; Y[2 * k + 1] = -s[N - k][1]; }
    fftw_free(s);
}

EXPORT void fdMagn(double *X, double *Y, int N)
{
    for (int k = 0; k < N; k++) Y[k] = hypot(X[2 * k], X[2 * k + 1]);
}

EXPORT void fdPhase(double *X, double *Y, int N)
{
    for (int k = 0; k < N; k++) Y[k] = atan2(X[2 * k + 1], X[2 * k]);
}

EXPORT void fdMagnToMagndB(double *X, double *Y, int N)
{
    for (int k = 0; k < N; k++) Y[k] = db(X[k]);
}

EXPORT void fdUnwrapPhase(double *X, double *Y, int N)
{
    if (N < 1) return;
    double prev = X[0], acc = X[0];
    Y[0] = X[0];
    for (int k = 1; k < N; k++) {
        double x = X[k];
        acc += wrap(x - prev);
        prev = x;
        Y[k] = acc;
    }
}

EXPORT void fdWrapPhase(double *X, double *Y, int N)
{
    for (int k = 0; k < N; k++) Y[k] = wrap(X[k]);
}

EXPORT void fdGroupDelayMs(double *Freq, double *Phase, double *GD, int N)
{
    if (N < 2) { if (N == 1) GD[0] = 0; return; }
    double *t = malloc(sizeof(double) * N);
    for (int k = 0; k < N; k++) {
        int l = k > 0 ? k - 1 : 0, h = k < N - 1 ? k + 1 : N - 1;
        t[k] = -(Phase[h] - Phase[l]) / (2.0 * M_PI * (Freq[h] - Freq[l])) * 1000.0;
    }
    memcpy(GD, t, sizeof(double) * N);
    free(t);
}

/* The nine parallel parts of the fractional-octave smoothings: part pStep writes its ninth. The
 * Hann weight 0.5 + 0.5 cos(c (log2 j - log2 k)) splits by cos(a - b) = cos a cos b + sin a sin b,
 * so running sums over the bins give each window's weighted mean in constant time. */
static void smooth_part(double *X, double *Y, double W, int FullBand, double FreqL, double FreqH, int Fs, int pStep,
                        int N, int hann)
{
    int M = N / 2 + 1, k0 = (int)((long)M * pStep / 9), k1 = (int)((long)M * (pStep + 1) / 9);
    double df = (double)Fs / N, c = W > 0 ? 2.0 * M_PI / W : 0.0;
    /* running sums from bin 1: x, x cos, x sin, cos, sin */
    double *S = calloc(5 * (size_t)(M + 1), sizeof(double)), *out = malloc(sizeof(double) * (k1 - k0 + 1));
    for (int j = 1; j < M; j++) {
        double cj = cos(c * log2(j)), sj = sin(c * log2(j)), v[5] = {X[j], X[j] * cj, X[j] * sj, cj, sj};
        for (int i = 0; i < 5; i++) S[5 * (j + 1) + i] = S[5 * j + i] + v[i];
    }
    for (int k = k0; k < k1; k++) {
        double f = k * df;
        if (k == 0 || (!FullBand && (f < FreqL || f > FreqH))) { out[k - k0] = X[k]; continue; }
        int lo = (int)ceil(f * pow(2.0, -W / 2) / df), hi = (int)floor(f * pow(2.0, W / 2) / df);
        if (lo > k) lo = k;
        if (lo < 1) lo = 1;
        if (hi < k) hi = k;
        if (hi > M - 1) hi = M - 1;
        double d[5], n = hi - lo + 1;
        for (int i = 0; i < 5; i++) d[i] = S[5 * (hi + 1) + i] - S[5 * lo + i];
        if (hann) {
            double ck = cos(c * log2(k)), sk = sin(c * log2(k));
            out[k - k0] = (d[0] + ck * d[1] + sk * d[2]) / (n + ck * d[3] + sk * d[4]);
        } else {
            out[k - k0] = d[0] / n;
        }
    }
    memcpy(Y + k0, out, sizeof(double) * (k1 - k0));
    free(out);
    free(S);
}

EXPORT void fdpHannSmoothing(double *X, double *Y, double sOctFactor, int FullBand, double FreqL, double FreqH,
                             int Fs, int pStep, int N)
{
    smooth_part(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N, 1);
}

EXPORT void fdpRectSmoothing(double *X, double *Y, double sOctFactor, int FullBand, double FreqL, double FreqH,
                             int Fs, int pStep, int N)
{
    smooth_part(X, Y, sOctFactor, FullBand, FreqL, FreqH, Fs, pStep, N, 0);
}

EXPORT void fdSegmentedTarget(double *StartFreq, double *StopFreq, double *Slope, int xLen, double *yFreq,
                              double *yMagndB, int yLen)
{
    for (int i = 0; i < xLen; i++) {
        if (StartFreq[i] <= 0) continue;
        for (int k = 0; k < yLen; k++) {
            double f = yFreq[k];
            if (f < StartFreq[i]) continue;
            if (f > StopFreq[i]) f = StopFreq[i];
            yMagndB[k] += Slope[i] * log2(f / StartFreq[i]);
        }
    }
}

EXPORT void fdBellMagndB(double Fc, double GaindB, double Q, double *Freq, double *MagndB, int N)
{
    bell_t c = bell_coef(Fc, GaindB, Q, 48000.0);
    for (int k = 0; k < N; k++) {
        double s = sin(M_PI / 48000.0 * Freq[k]);
        MagndB[k] = bell_db(&c, s * s);
    }
}

EXPORT void fdMagnInvWithTarget(double *xMagndB, double *MagnTargetdB, double *MagnPostEqdB, double RegFact,
                                double MaxBoostdB, double *MagnCorrPerc, double *yMagndB, int N)
{
    double floor_db = 20.0 * log10(RegFact);
    for (int k = 0; k < N; k++) {
        double x = xMagndB[k] < floor_db ? floor_db : xMagndB[k];
        double y = MagnCorrPerc[k] * (MagnTargetdB[k] - x);
        yMagndB[k] = (y > MaxBoostdB ? MaxBoostdB : y) + MagnPostEqdB[k];
    }
}

EXPORT void fdAeqCorrUpdateCurve(double *xFreqLog, double Freq1, double Freq2, double Perc1, double Perc2,
                                 double BW1, double BW2, int Mode, double *Y, int N)
{
    double l1 = lg(Freq1), l2 = lg(Freq2);
    for (int k = 0; k < N; k++) {
        double lf = xFreqLog[k];
        if (Mode == 0) {
            double d = (l1 - lf) / log10(2.0), bw = BW1, p = Perc1;
            if (lf > l2) { d = (lf - l2) / log10(2.0); bw = BW2; p = Perc2; }
            else if (lf >= l1) { Y[k] = 1.0; continue; }
            Y[k] = d >= bw ? p : p + (1.0 - p) * 0.5 * (1.0 + cos(M_PI * d / bw));
        } else {
            double d = fabs(lf - l1) / log10(2.0);
            if (d < BW1 / 2) Y[k] *= 1.0 - (1.0 - Perc1) * 0.5 * (1.0 + cos(2.0 * M_PI * d / BW1));
        }
    }
}

EXPORT void fdPhaseInv(double *xFreq, double *xUnwrappedPhase, double *xUnwrappedPhaseSmoothed, double *PhaseCorrPerc,
                       double PhaseCorrEndFreq, double PhaseCorrMaxFreq, double *yUnwrappedPhase, int N)
{
    for (int k = 0; k < N; k++) {
        double f = xFreq[k];
        if (f <= PhaseCorrEndFreq)
            yUnwrappedPhase[k] = -PhaseCorrPerc[k] * xUnwrappedPhase[k];
        else if (f < PhaseCorrMaxFreq)
            yUnwrappedPhase[k] = -PhaseCorrPerc[k] * xUnwrappedPhaseSmoothed[k] *
                                 (PhaseCorrMaxFreq - f) / (PhaseCorrMaxFreq - PhaseCorrEndFreq);
        else
            yUnwrappedPhase[k] = 0;
    }
}

/* h = N-point real time response of N/2+1 bins of dB magnitude and phase */
static void magn_phase_to_td(const double *MagndB, const double *Phase, double *h, int N)
{
    fftw_complex *s = fftw_malloc(sizeof(fftw_complex) * (N / 2 + 1));
    for (int k = 0; k <= N / 2; k++) {
        double m = pow(10.0, MagndB[k] / 20.0), p = Phase ? Phase[k] : 0.0;
        s[k][0] = m * cos(p);
        s[k][1] = m * sin(p);
    }
    c2r(s, N, h);
    fftw_free(s);
}

EXPORT void fdMagnPhaseToTd(double *MagndB, double *Phase, double *Y, int yLen, int yShift, int N)
{
    double *h = malloc(sizeof(double) * N);
    magn_phase_to_td(MagndB, Phase, h, N);
    for (int n = 0; n < yLen; n++) Y[n] = h[(((n - yShift) % N) + N) % N];
    free(h);
}

EXPORT int fdAeqFirCut(double *xMagndB, double *xPhase, double *Y, double *yMagndB, double *yPhase, int yLen,
                       int FirCutMode, double LatencyMs, int N)
{
    int H = N / 2 + 1, L = 0;
    double *h = malloc(sizeof(double) * N);
    fftw_complex *s = fftw_malloc(sizeof(fftw_complex) * H);
    if (FirCutMode == 5) {
        /* minimum phase through the real cepstrum */
        for (int k = 0; k < H; k++) { s[k][0] = xMagndB[k] * (M_LN10 / 20.0); s[k][1] = 0; }
        c2r(s, N, h);
        for (int n = 1; n < N; n++) h[n] = n < N / 2 ? 2.0 * h[n] : (n == N / 2 ? h[n] : 0.0);
        r2c(h, N, N, s);
        for (int k = 0; k < H; k++) {
            double m = exp(s[k][0]), p = s[k][1];
            s[k][0] = m * cos(p);
            s[k][1] = m * sin(p);
        }
        c2r(s, N, h);
    } else {
        magn_phase_to_td(xMagndB, FirCutMode == 4 ? NULL : xPhase, h, N);
    }
    if (FirCutMode == 4) {
        L = yLen / 2;
    } else if (FirCutMode == 0) {
        L = (int)lround(LatencyMs * 48.0);
        if (L < 0) L = 0;
        if (L > yLen - 1) L = yLen - 1;
    } else if (FirCutMode >= 1 && FirCutMode <= 3) {
        /* E(L): energy outside samples -L .. yLen-1-L, from a circular running sum */
        double total = 0, in = 0, *E = malloc(sizeof(double) * yLen), Emin;
        for (int n = 0; n < N; n++) total += h[n] * h[n];
        for (int n = 0; n < yLen; n++) in += h[n] * h[n];
        E[0] = total - in;
        for (int l = 1; l < yLen; l++) {
            int add = (N - l) % N, drop = yLen - l;
            in += h[add] * h[add] - h[drop] * h[drop];
            E[l] = total - in;
        }
        int L1 = 0, L2 = 0;
        for (int l = 1; l < yLen; l++)
            if (E[l] < E[L1]) L1 = l;
        Emin = E[L1];
        while (E[L2] > 2.0 * Emin) L2++;
        L = FirCutMode == 1 ? L1 : FirCutMode == 2 ? L2 : (L1 + L2) / 2;
        free(E);
    }
    for (int n = 0; n < yLen; n++) Y[n] = h[(((n - L) % N) + N) % N];
    /* the response achieved by the cut, latency taken out */
    memset(h, 0, sizeof(double) * N);
    for (int n = 0; n < yLen; n++) h[(((n - L) % N) + N) % N] = Y[n];
    r2c(h, N, N, s);
    spectrum(s, H, NULL, yMagndB, yPhase);
    fftw_free(s);
    free(h);
    return L;
}

EXPORT void tdIirBellFiltering(int *iFreq, int *iGainIdx, int *iQIdx, int nFilt, double *X, int xLen, int Fs)
{
    for (int f = 0; f < nFilt; f++) {
        bell_t c = bell_idx(iFreq[f], iGainIdx[f], iQIdx[f], Fs);
        double s1 = 0, s2 = 0;
        for (int n = 0; n < xLen; n++) {
            double v = X[n] - c.a1 * s1 - c.a2 * s2;
            X[n] = c.b0 * v + c.b1 * s1 + c.b2 * s2;
            s2 = s1;
            s1 = v;
        }
    }
}

EXPORT int fdAeqIirFindBellFreq(double *Freq, double *TargetMagndB, int *FreqIdx1, int *FreqIdx2, int N)
{
    (void)Freq;
    int lo = 0, hi = 0;
    for (int k = 1; k < N; k++) {
        if (TargetMagndB[k] < TargetMagndB[lo]) lo = k;
        if (TargetMagndB[k] > TargetMagndB[hi]) hi = k;
    }
    *FreqIdx1 = lo;
    *FreqIdx2 = hi;
    return N > 0 && fmax(fabs(TargetMagndB[lo]), fabs(TargetMagndB[hi])) >= 0.5;
}

EXPORT double fdAeqIirFindBellQ(int TargetFreqIdx, double *TargetMagndB, double *SineSqrTable, int iFreq,
                                int iGainIdx, int *iQIdx, int iMaxQIdx, int Fs, int N)
{
    (void)TargetFreqIdx;
    double base = 0, best = INFINITY;
    for (int k = 0; k < N; k++) base += TargetMagndB[k] * TargetMagndB[k];
    for (int q = 0; q <= iMaxQIdx; q++) {
        bell_t c = bell_idx(iFreq, iGainIdx, q, Fs);
        double err = 0;
        for (int k = 0; k < N; k++) {
            double d = TargetMagndB[k] - bell_db(&c, SineSqrTable[k]);
            err += d * d;
        }
        if (err < best) { best = err; *iQIdx = q; }
    }
    return base - best;
}

EXPORT void fdAeqIirApplyBell(double *TargetMagndB, double *SineSqrTable, double *CpxExpTable, int iFreq, int iGainIdx,
                              int iQIdx, double *UnwrappedPhase, int Fs, int N)
{
    bell_t c = bell_idx(iFreq, iGainIdx, iQIdx, Fs);
    for (int k = 0; k < N; k++) {
        const double *e = CpxExpTable + 4 * k; /* cos w, cos 2w, sin w, sin 2w */
        double nr = c.b0 + c.b1 * e[0] + c.b2 * e[1], ni = -(c.b1 * e[2] + c.b2 * e[3]);
        double dr = 1.0 + c.a1 * e[0] + c.a2 * e[1], di = -(c.a1 * e[2] + c.a2 * e[3]);
        TargetMagndB[k] -= bell_db(&c, SineSqrTable[k]);
        UnwrappedPhase[k] += atan2(ni, nr) - atan2(di, dr);
    }
}
