/*
 * Stand-in for the native netlzh32.dll, which is not to be had: an LZH compressor and
 * decompressor with the two entry points Compression.vb declares. LZSS over a 4096-byte window
 * (matches of 3 to 60 bytes, found through hash chains) whose literals and match lengths are
 * coded with an adaptive canonical Huffman code, rebuilt from the running symbol counts every 256
 * symbols on both sides; a match distance follows its length as 12 plain bits.
 *
 * Output: [CRC-16 (2 bytes, CRC flag only)] [uncompressed length, 4 bytes little-endian]
 * [method byte: 1 = LZH, 0 = stored when LZH would not fit] [data]. With the CRC flag the first
 * six bytes are the prefix that Message.vb resends on a resumed transfer, and the CRC (CCITT,
 * initial 0) covers every byte after itself; DecodeArray refuses data whose CRC does not match.
 * Both functions return the number of bytes written, or 0 on any failure.
 * Built by the README's build command as libnetlzh32.so, which Mono finds for "netlzh32.dll".
 */
#include <stdlib.h>
#include <string.h>

#define WSIZE 4096
#define MINMATCH 3
#define MAXMATCH 60
#define NSYM (256 + MAXMATCH - MINMATCH + 1)
#define MAXLEN 24
#define REBUILD 256
#define HASHSIZE 8192
#define MAXCHAIN 256

typedef struct {
    unsigned freq[NSYM];
    unsigned char len[NSYM];
    unsigned code[NSYM];
    unsigned short sorted[NSYM];
    int firstcode[MAXLEN + 2], firstidx[MAXLEN + 2], count[MAXLEN + 2];
    unsigned total, since;
} model;

static const unsigned *sort_freq;
static int by_freq(const void *a, const void *b)
{
    int x = *(const unsigned short *)a, y = *(const unsigned short *)b;
    if (sort_freq[x] != sort_freq[y]) return sort_freq[x] < sort_freq[y] ? -1 : 1;
    return x - y;
}

/* Huffman code lengths by the two-queue method on symbols sorted by count, then canonical codes
 * in order of (length, symbol). Counts are halved while a code would be longer than MAXLEN. */
static void build(model *m)
{
    unsigned short leaves[NSYM];
    unsigned weight[2 * NSYM];
    int parent[2 * NSYM], depth[2 * NSYM];
    int i, s, len, code, idx;
    for (;;) {
        int nleaf = 0, nnode = NSYM, li = 0, ni = NSYM, maxdepth = 0;
        for (s = 0; s < NSYM; s++) leaves[s] = (unsigned short)s;
        sort_freq = m->freq;
        qsort(leaves, NSYM, sizeof leaves[0], by_freq);
        for (s = 0; s < NSYM; s++) weight[s] = m->freq[s];
        nleaf = NSYM;
        while ((nleaf - li) + (nnode - ni) > 1) {
            int pick[2], k;
            for (k = 0; k < 2; k++) {
                if (li < nleaf && (ni >= nnode || weight[leaves[li]] <= weight[ni])) pick[k] = leaves[li++];
                else pick[k] = ni++;
            }
            weight[nnode] = weight[pick[0]] + weight[pick[1]];
            parent[pick[0]] = parent[pick[1]] = nnode;
            nnode++;
        }
        depth[nnode - 1] = 0;
        for (i = nnode - 2; i >= NSYM; i--) depth[i] = depth[parent[i]] + 1;
        for (s = 0; s < NSYM; s++) {
            depth[s] = depth[parent[s]] + 1;
            if (depth[s] > maxdepth) maxdepth = depth[s];
        }
        if (maxdepth <= MAXLEN) {
            for (s = 0; s < NSYM; s++) m->len[s] = (unsigned char)depth[s];
            break;
        }
        m->total = 0;
        for (s = 0; s < NSYM; s++) m->total += (m->freq[s] = (m->freq[s] + 1) / 2);
    }
    memset(m->count, 0, sizeof m->count);
    for (s = 0; s < NSYM; s++) m->count[m->len[s]]++;
    for (code = 0, idx = 0, len = 1; len <= MAXLEN; len++) {
        m->firstcode[len] = code;
        m->firstidx[len] = idx;
        for (s = 0; s < NSYM; s++)
            if (m->len[s] == len) { m->sorted[idx++] = (unsigned short)s; m->code[s] = (unsigned)code++; }
        code <<= 1;
    }
}

static void model_init(model *m)
{
    int s;
    for (s = 0; s < NSYM; s++) m->freq[s] = 1;
    m->total = NSYM;
    m->since = 0;
    build(m);
}

static void model_update(model *m, int s)
{
    m->freq[s]++;
    if (++m->total > 60000) {
        int i;
        m->total = 0;
        for (i = 0; i < NSYM; i++) m->total += (m->freq[i] = (m->freq[i] + 1) / 2);
    }
    if (++m->since == REBUILD) { m->since = 0; build(m); }
}

typedef struct { unsigned char *buf; int size, pos; unsigned acc; int nacc; } bits;

static int put(bits *b, unsigned value, int n)
{
    while (n-- > 0) {
        b->acc = (b->acc << 1) | ((value >> n) & 1);
        if (++b->nacc == 8) {
            if (b->pos >= b->size) return 0;
            b->buf[b->pos++] = (unsigned char)b->acc;
            b->acc = 0;
            b->nacc = 0;
        }
    }
    return 1;
}

static int get(bits *b)
{
    int bit;
    if (b->nacc == 0) {
        if (b->pos >= b->size) return -1;
        b->acc = b->buf[b->pos++];
        b->nacc = 8;
    }
    bit = (b->acc >> 7) & 1;
    b->acc = (b->acc << 1) & 0xFF;
    b->nacc--;
    return bit;
}

static unsigned short crc16(const unsigned char *p, int n)
{
    unsigned crc = 0;
    int i;
    while (n-- > 0) {
        crc ^= (unsigned)*p++ << 8;
        for (i = 0; i < 8; i++) crc = (crc & 0x8000) ? ((crc << 1) ^ 0x1021) : (crc << 1);
    }
    return (unsigned short)(crc & 0xFFFF);
}

static int hash3(const unsigned char *p)
{
    return ((p[0] << 5) ^ (p[1] << 3) ^ p[2]) & (HASHSIZE - 1);
}

/* LZH-codes in[0..n) into out; returns the bytes written, or 0 when they do not fit. */
static int lzh_encode(const unsigned char *in, int n, unsigned char *out, int size)
{
    model m;
    bits b = { out, size, 0, 0, 0 };
    int *head = malloc(HASHSIZE * sizeof(int)), *prev = malloc(WSIZE * sizeof(int));
    int i = 0, k, ok = 1;
    for (k = 0; k < HASHSIZE; k++) head[k] = -1;
    model_init(&m);
    while (i < n && ok) {
        int best = 0, dist = 0, cand, chain = 0, limit = n - i < MAXMATCH ? n - i : MAXMATCH;
        if (limit >= MINMATCH) {
            for (cand = head[hash3(in + i)]; cand >= 0 && i - cand <= WSIZE && chain < MAXCHAIN; cand = prev[cand % WSIZE], chain++) {
                int l = 0;
                while (l < limit && in[cand + l] == in[i + l]) l++;
                if (l > best) { best = l; dist = i - cand; if (l == limit) break; }
            }
        }
        if (best >= MINMATCH) {
            int s = 256 + best - MINMATCH;
            ok = put(&b, m.code[s], m.len[s]) && put(&b, (unsigned)(dist - 1), 12);
            model_update(&m, s);
        } else {
            best = 1;
            ok = put(&b, m.code[in[i]], m.len[in[i]]);
            model_update(&m, in[i]);
        }
        for (k = 0; k < best; k++, i++) {
            if (i + MINMATCH <= n) {
                int h = hash3(in + i);
                prev[i % WSIZE] = head[h];
                head[h] = i;
            }
        }
    }
    if (ok && b.nacc > 0) ok = put(&b, 0, 8 - b.nacc);
    free(head);
    free(prev);
    return ok ? b.pos : 0;
}

static int lzh_decode(const unsigned char *in, int size, unsigned char *out, int n)
{
    model m;
    bits b = { (unsigned char *)in, size, 0, 0, 0 };
    int i = 0;
    model_init(&m);
    while (i < n) {
        int code = 0, len = 0, s = -1, bit;
        while (s < 0) {
            if ((bit = get(&b)) < 0 || ++len > MAXLEN) return 0;
            code = (code << 1) | bit;
            if (code - m.firstcode[len] < m.count[len]) s = m.sorted[m.firstidx[len] + code - m.firstcode[len]];
        }
        model_update(&m, s);
        if (s < 256) {
            out[i++] = (unsigned char)s;
        } else {
            int l = s - 256 + MINMATCH, dist = 0, k;
            for (k = 0; k < 12; k++) {
                if ((bit = get(&b)) < 0) return 0;
                dist = (dist << 1) | bit;
            }
            dist++;
            if (dist > i || i + l > n) return 0;
            for (k = 0; k < l; k++, i++) out[i] = out[i - dist];
        }
    }
    return i;
}

int EncodeArray(unsigned char *input, unsigned char *output, int insize, int outsize, short crc)
{
    int head = crc ? 2 : 0, n;
    if (insize < 0 || outsize < head + 5) return 0;
    output[head] = (unsigned char)insize;
    output[head + 1] = (unsigned char)(insize >> 8);
    output[head + 2] = (unsigned char)(insize >> 16);
    output[head + 3] = (unsigned char)(insize >> 24);
    output[head + 4] = 1;
    n = lzh_encode(input, insize, output + head + 5, outsize - head - 5);
    if (n == 0 && insize > 0) {
        if (insize > outsize - head - 5) return 0;
        output[head + 4] = 0;
        memcpy(output + head + 5, input, (size_t)insize);
        n = insize;
    }
    n += head + 5;
    if (crc) {
        unsigned short c = crc16(output + 2, n - 2);
        output[0] = (unsigned char)(c >> 8);
        output[1] = (unsigned char)c;
    }
    return n;
}

int DecodeArray(unsigned char *input, unsigned char *output, int insize, int outsize, short crc)
{
    int head = crc ? 2 : 0, n;
    if (insize < head + 5) return 0;
    if (crc && crc16(input + 2, insize - 2) != ((input[0] << 8) | input[1])) return 0;
    n = input[head] | (input[head + 1] << 8) | (input[head + 2] << 16) | (input[head + 3] << 24);
    if (n < 0 || n > outsize) return 0;
    if (input[head + 4] == 0) {
        if (insize - head - 5 != n) return 0;
        memcpy(output, input + head + 5, (size_t)n);
        return n;
    }
    return lzh_decode(input + head + 5, insize - head - 5, output, n) == n ? n : 0;
}
