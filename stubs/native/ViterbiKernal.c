/*
 * Stand-in for the native kernel ViterbiKernal.dll, which is not to be had: a rate 1/2, K=7
 * convolutional encoder and soft-decision Viterbi decoder with the entry points that
 * ViterbiEncoderLibrary imports. Same polynomials (0x6D, 0x4F, the newest bit in bit 0 of the
 * encoder window) and the same metric table layout (mettab[symbol bit][quantised level]) as the
 * main program's Viterbi.vb. Symbols are bytes: a 0 bit near 128 - amp, a 1 bit near 128 + amp.
 * Built by the README's build command as libViterbiKernal.so; ViterbiEncoderLibrary.dll.config
 * maps the library and the decorated encodeSafe name to it.
 */
#include <math.h>
#include <stdlib.h>
#include <string.h>

#define POLYA 0x6D
#define POLYB 0x4F
#define OFFSET 128

static int parity(int x)
{
    x ^= x >> 4;
    x ^= x >> 2;
    x ^= x >> 1;
    return x & 1;
}

static double normal(double x)
{
    return 0.5 + 0.5 * erf(x / sqrt(2.0));
}

/* Fills mettab with log-likelihood metrics for every quantised level: log2 of the symbol's
 * probability over the mean of both, less bias, scaled, then rounded. Levels 0 and 255 are the
 * open tails. */
int gen_met(int mettab[2][256], int amp, double esn0, double bias, int scale)
{
    double sigma = sqrt(0.5 / pow(10.0, esn0 / 10.0));
    int i, bit;
    for (i = 0; i < 256; i++) {
        double hi = ((i - OFFSET) + 0.5) / amp, lo = ((i - OFFSET) - 0.5) / amp;
        double p1 = (i == 255 ? 1.0 : normal((hi - 1) / sigma)) - (i == 0 ? 0.0 : normal((lo - 1) / sigma));
        double p0 = (i == 255 ? 1.0 : normal((hi + 1) / sigma)) - (i == 0 ? 0.0 : normal((lo + 1) / sigma));
        for (bit = 0; bit < 2; bit++) {
            double p = bit ? p1 : p0;
            double metric = log2(2 * p / (p0 + p1)) - bias;
            if (p <= 0) metric = -1000;
            mettab[bit][i] = (int)floor(metric * scale + 0.5);
        }
    }
    return 0;
}

/* Maps symbol bits in place to quantised amplitudes around 128. */
void modulate(unsigned char *symbols, unsigned nsyms, double amp)
{
    unsigned i;
    for (i = 0; i < nsyms; i++) {
        int level = (int)floor(OFFSET + (symbols[i] ? amp : -amp) + 0.5);
        symbols[i] = (unsigned char)(level < 0 ? 0 : level > 255 ? 255 : level);
    }
}

/* Adds Gaussian noise of deviation amp (Box-Muller) to quantised symbols, clamped to 0..255. */
void addnoise(unsigned char **symbols, unsigned nsyms, double amp)
{
    unsigned i;
    for (i = 0; i < nsyms; i++) {
        double u1 = (rand() + 1.0) / (RAND_MAX + 2.0), u2 = (rand() + 1.0) / (RAND_MAX + 2.0);
        int level = (int)floor((*symbols)[i] + amp * sqrt(-2 * log(u1)) * cos(2 * M_PI * u2) + 0.5);
        (*symbols)[i] = (unsigned char)(level < 0 ? 0 : level > 255 ? 255 : level);
    }
}

static int encoder_state;

/* Encodes one data bit (bit 0 of data) with a running encoder state: returns the polynomial A
 * symbol in bit 1 and the polynomial B symbol in bit 0. */
unsigned char encodeBit(unsigned char data)
{
    encoder_state = ((encoder_state << 1) | (data & 1)) & 0x7F;
    return (unsigned char)((parity(encoder_state & POLYA) << 1) | parity(encoder_state & POLYB));
}

/* Encodes nbytes of data, most significant bit first, into two symbol bits per data bit, then 8
 * zero bits that bring the encoder back to state 0: 16 * nbytes + 16 symbols, the count it
 * returns. The encoder starts from state 0. */
int encodeSafe(unsigned char *symbols, unsigned char *data, unsigned nbytes)
{
    int state = 0, n = 0;
    unsigned i;
    int bit;
    for (i = 0; i <= nbytes; i++) {
        int byte = i < nbytes ? data[i] : 0;
        for (bit = 7; bit >= 0; bit--) {
            state = ((state << 1) | ((byte >> bit) & 1)) & 0x7F;
            symbols[n++] = (unsigned char)parity(state & POLYA);
            symbols[n++] = (unsigned char)parity(state & POLYB);
        }
    }
    return n;
}

/* Decodes nbits data bits (the count the caller passes) from 2 * nbits soft symbols and the 16
 * that follow them for the flush byte into nbits / 8 data bytes, following the best path that
 * ends in state 0, and writes that path's metric. Returns 0, or -1 when there is no whole data
 * byte to decode. */
int viterbi(unsigned long long *metric, unsigned char *data, unsigned char *symbols, unsigned nbits,
            int mettab[2][256])
{
    long long *now, *next, *swap;
    unsigned char *decisions;
    unsigned nsteps = (nbits / 8 + 1) * 8, k;
    int s, bit;
    if (nbits < 8) return -1;
    now = malloc(64 * sizeof(long long));
    next = malloc(64 * sizeof(long long));
    decisions = malloc((size_t)nsteps * 64);
    for (s = 0; s < 64; s++) now[s] = s ? -1000000000LL : 0;
    for (k = 0; k < nsteps; k++) {
        for (s = 0; s < 64; s++) next[s] = -4000000000000000000LL;
        for (s = 0; s < 64; s++) {
            for (bit = 0; bit < 2; bit++) {
                int window = (s << 1) | bit, to = window & 0x3F;
                long long m = now[s] + mettab[parity(window & POLYA)][symbols[2 * k]]
                                     + mettab[parity(window & POLYB)][symbols[2 * k + 1]];
                if (m > next[to]) {
                    next[to] = m;
                    decisions[k * 64 + to] = (unsigned char)(s >> 5); /* the bit that left the state */
                }
            }
        }
        swap = now; now = next; next = swap;
    }
    *metric = (unsigned long long)now[0];
    memset(data, 0, nbits / 8);
    for (s = 0, k = nsteps; k-- > 0;) {
        int in = s & 1;
        if (k < nsteps - 8 && in) data[k / 8] |= (unsigned char)(0x80 >> (k % 8));
        s = (s >> 1) | (decisions[k * 64 + s] << 5);
    }
    free(now);
    free(next);
    free(decisions);
    return 0;
}
