/* Stand-in for the device's recorder library (rcdrce.dll), for running the
 * program on Linux under Mono (loaded as librcdrce.so).
 *
 * A tape is a RIFF/WAVE file, 16-bit mono PCM (8000 Hz for GSM, else 11025),
 * with one extra chunk "rcdx" = int32 priority, uint32 text length in bytes
 * (0xFFFFFFFF: no text), UTF-8 text.  The whole tape is held in memory while
 * the handle is open.  Time runs on CLOCK_MONOTONIC; the microphone reads the
 * WAV file named by $RCDRCE_MIC_WAV in a loop (silence without it), each
 * sample scaled by the SetMicVolume level.
 * The Sonnet HTTP client is in sonnet.c.  Little-endian hosts only. */

#define _GNU_SOURCE
#include <errno.h>
#include <pthread.h>
#include <pwd.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/statvfs.h>
#include <time.h>
#include <unistd.h>
#include "rcdrce.h"

enum { ACT_NONE = 0, ACT_RECORD = 1, ACT_PLAY = 2, ACT_REWIND = 4, ACT_FFWD = 5 };
enum { R_WORKTYPE, R_PATIENT, R_DESCR, R_DATE, R_TIME, R_SLOTS };
#define AUTHOR_FIELD 42

typedef struct tape {
    struct tape *next;
    char *path;
    int rate;
    int keep;               /* existing file we could not read: never overwritten */
    int16_t *smp;
    size_t n, cap, pos;     /* in samples */
    int action;
    int64_t t0;             /* SETUPACTION time, ns */
    size_t done;            /* samples handled since t0 */
    size_t session;         /* samples recorded since SETUPACTION(record) */
    char *text;             /* SETTEXT text (UTF-8), NULL when none */
    uint16_t *text16;
    size_t text16n;
    int priority;
    uint16_t *ret[R_SLOTS]; /* UTF-16 results handed to the caller */
} tape;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static tape *tapes;

/* ---- shared helpers ---- */

uint16_t *rc_utf16(const char *s, size_t n, size_t *len)
{
    if (!s) s = "";
    if (n == (size_t)-1) n = strlen(s);
    uint16_t *out = malloc((n + 1) * sizeof *out);   /* never more units than bytes */
    const unsigned char *p = (const unsigned char *)s, *e = p + n;
    size_t k = 0;
    while (p < e) {
        uint32_t c = *p++;
        int more, i;
        if (c < 0x80) more = 0;
        else if (c >= 0xC2 && c < 0xE0) { c &= 0x1F; more = 1; }
        else if (c >= 0xE0 && c < 0xF0) { c &= 0x0F; more = 2; }
        else if (c >= 0xF0 && c < 0xF5) { c &= 0x07; more = 3; }
        else { out[k++] = 0xFFFD; continue; }
        for (i = 0; i < more && p < e && (*p & 0xC0) == 0x80; i++)
            c = (c << 6) | (*p++ & 0x3F);
        if (i < more || c > 0x10FFFF || (c >= 0xD800 && c < 0xE000)) c = 0xFFFD;
        if (c >= 0x10000) {
            c -= 0x10000;
            out[k++] = 0xD800 | (c >> 10);
            out[k++] = 0xDC00 | (c & 0x3FF);
        } else out[k++] = c;
    }
    out[k] = 0;
    if (len) *len = k;
    return out;
}

char *rc_path(const char *s)
{
    char *p = strdup(s ? s : ""), *q;
    for (q = p; *q; q++) if (*q == '\\') *q = '/';
    return p;
}

static int64_t now_ns(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (int64_t)ts.tv_sec * 1000000000 + ts.tv_nsec;
}

static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static uint16_t le16(const unsigned char *p) { return p[0] | p[1] << 8; }
static void put32(unsigned char *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }
static void put16(unsigned char *p, uint16_t v) { p[0] = v; p[1] = v >> 8; }

/* ---- WAV files ---- */

typedef struct { int rate, prio; int16_t *smp; size_t n; char *text; } wavinfo;

/* 0: read; -1: cannot open (errno); -2: not a 16-bit PCM WAV.
 * Takes the first channel; a chunk running past the end is cut there. */
static int wav_read(const char *path, wavinfo *w)
{
    memset(w, 0, sizeof *w);
    FILE *f = fopen(path, "rb");
    if (!f) return -1;
    size_t size = 0, cap = 1 << 16, got;
    unsigned char *b = malloc(cap);
    while ((got = fread(b + size, 1, cap - size, f)) > 0)
        if ((size += got) == cap) b = realloc(b, cap *= 2);
    fclose(f);

    const unsigned char *data = NULL;
    size_t off = 12, dlen = 0;
    int fmt = 0, ch = 0, bits = 0;
    if (size < 12 || memcmp(b, "RIFF", 4) || memcmp(b + 8, "WAVE", 4)) goto bad;
    while (off + 8 <= size) {
        const unsigned char *c = b + off;
        size_t len = le32(c + 4);
        off += 8;
        if (len > size - off) len = size - off;
        if (!memcmp(c, "fmt ", 4) && len >= 16) {
            fmt = le16(c + 8); ch = le16(c + 10); w->rate = le32(c + 12); bits = le16(c + 22);
        } else if (!memcmp(c, "data", 4)) {
            data = c + 8; dlen = len;
        } else if (!memcmp(c, "rcdx", 4) && len >= 8) {
            uint32_t tl = le32(c + 12);
            w->prio = (int32_t)le32(c + 8);
            if (tl != 0xFFFFFFFF && tl <= len - 8) w->text = strndup((const char *)c + 16, tl);
        }
        off += len + (len & 1);
    }
    if (!data || (fmt != 1 && fmt != 0xFFFE) || bits != 16 || ch < 1 || w->rate <= 0) goto bad;
    w->n = dlen / (2 * ch);
    w->smp = malloc(w->n * 2 + 2);
    for (size_t i = 0; i < w->n; i++) w->smp[i] = (int16_t)le16(data + 2 * ch * i);
    free(b);
    return 0;
bad:
    free(b);
    free(w->text);
    w->text = NULL;
    return -2;
}

static int wr(FILE *f, const void *p, size_t n) { return n == 0 || fwrite(p, 1, n, f) == n; }

/* Written to "<path>.tmp", then renamed over the tape. */
static int tape_write(tape *t)
{
    if (t->keep) return 0;
    size_t dlen = t->n * 2, tl = t->text ? strlen(t->text) : 0, xlen = 8 + tl;
    unsigned char h[44], x[16], pad = 0;
    memcpy(h, "RIFF", 4);
    put32(h + 4, 4 + 24 + 8 + dlen + (dlen & 1) + 8 + xlen + (xlen & 1));
    memcpy(h + 8, "WAVEfmt ", 8);
    put32(h + 16, 16); put16(h + 20, 1); put16(h + 22, 1);
    put32(h + 24, t->rate); put32(h + 28, t->rate * 2); put16(h + 32, 2); put16(h + 34, 16);
    memcpy(h + 36, "data", 4); put32(h + 40, dlen);
    memcpy(x, "rcdx", 4); put32(x + 4, xlen);
    put32(x + 8, (uint32_t)t->priority); put32(x + 12, t->text ? tl : 0xFFFFFFFF);

    char *tmp = malloc(strlen(t->path) + 5);
    sprintf(tmp, "%s.tmp", t->path);
    FILE *f = fopen(tmp, "wb");
    int ok = f && wr(f, h, 44) && wr(f, t->smp, dlen) && wr(f, &pad, dlen & 1)
        && wr(f, x, 16) && wr(f, t->text, tl) && wr(f, &pad, xlen & 1);
    if (f && fclose(f) != 0) ok = 0;
    if (ok && rename(tmp, t->path) != 0) ok = 0;
    if (!ok) { int e = errno; unlink(tmp); errno = e; }
    free(tmp);
    return ok ? 0 : -1;
}

/* ---- the microphone ---- */

static int16_t *mic;
static size_t mic_n, mic_i;
static char *mic_file;      /* the $RCDRCE_MIC_WAV that mic holds */
static int mic_volume = 100;    /* percent, from SetMicVolume */

/* At the start of each recording: (re)load the microphone when $RCDRCE_MIC_WAV has changed. */
static void mic_open(void)
{
    const char *f = getenv("RCDRCE_MIC_WAV");
    wavinfo w;
    if (!f) f = "";
    if (mic_file && !strcmp(f, mic_file)) return;
    free(mic); mic = NULL; mic_n = mic_i = 0;
    free(mic_file); mic_file = strdup(f);
    if (*f && wav_read(f, &w) == 0) { mic = w.smp; mic_n = w.n; free(w.text); }
}

static int16_t mic_next(void)
{
    if (!mic_n) return 0;
    if (mic_i >= mic_n) mic_i = 0;
    return mic[mic_i++] * mic_volume / 100;
}

/* ---- handles ---- */

/* The live tape for handle h, with the lock held; NULL (unlocked) if unknown. */
static tape *get(intptr_t h)
{
    pthread_mutex_lock(&lock);
    for (tape *t = tapes; t; t = t->next)
        if ((intptr_t)t == h) return t;
    pthread_mutex_unlock(&lock);
    return NULL;
}

static intptr_t put(intptr_t r) { pthread_mutex_unlock(&lock); return r; }

static int level(const int16_t *s, size_t n)
{
    int peak = 0;
    for (size_t i = 0; i < n; i++) {
        int a = s[i] < 0 ? -s[i] : s[i];
        if (a > peak) peak = a;
    }
    return peak > 32767 ? 100 : peak * 100 / 32767;
}

/* Samples due since the last step, by the wall clock. */
static size_t due(tape *t)
{
    size_t want = (size_t)((now_ns() - t->t0) * t->rate / 1000000000);
    size_t n = want > t->done ? want - t->done : 0;
    t->done += n;
    return n;
}

static int record_step(tape *t)
{
    size_t n = due(t);
    if (!n) return 0;
    if (t->pos + n > t->cap) {
        t->cap = (t->pos + n) * 2 + t->rate;
        t->smp = realloc(t->smp, t->cap * 2);
    }
    for (size_t i = 0; i < n; i++) t->smp[t->pos + i] = mic_next();
    int l = level(t->smp + t->pos, n);
    t->pos += n;
    if (t->pos > t->n) t->n = t->pos;
    t->session += n;
    return l;
}

static void stop(tape *t)
{
    if (t->action == ACT_RECORD) record_step(t);
    t->action = ACT_NONE;
}

static void set_text(tape *t, const char *s)
{
    free(t->text);
    free(t->text16);
    t->text = strdup(s ? s : "");
    t->text16 = rc_utf16(t->text, (size_t)-1, &t->text16n);
}

/* Hand out a UTF-16 copy that stays valid until the next call of that getter. */
static intptr_t ret16(tape *t, int slot, const uint16_t *s, size_t n)
{
    uint16_t *b = realloc(t->ret[slot], (n + 1) * 2);
    memcpy(b, s, n * 2);
    b[n] = 0;
    t->ret[slot] = b;
    return (intptr_t)b;
}

static intptr_t key_value(tape *t, int slot, const char *key)
{
    size_t kl = strlen(key), i, j, e;
    if (!t->text16) return 0;
    for (i = 0; i + kl <= t->text16n; i++) {
        for (j = 0; j < kl && t->text16[i + j] == (unsigned char)key[j]; j++) ;
        if (j < kl) continue;
        for (e = i + kl; e < t->text16n && t->text16[e] != ';'; e++) ;
        return ret16(t, slot, t->text16 + i + kl, e - i - kl);
    }
    return 0;
}

static intptr_t field(tape *t, int slot, size_t at, size_t n)
{
    if (!t->text16 || t->text16n < at + n) return 0;
    return ret16(t, slot, t->text16 + at, n);
}

/* ---- tape entry points ---- */

intptr_t INITSOUND(const char *file, const char *backupFile, intptr_t option)
{
    tape *t = calloc(1, sizeof *t);
    wavinfo w;
    int r;
    (void)backupFile; (void)option;
    t->path = rc_path(file);
    t->rate = 11025;
    r = wav_read(t->path, &w);
    if (r == 0) {
        t->rate = w.rate;
        t->smp = w.smp;
        t->n = t->cap = t->pos = w.n;    /* opened at the end, where the slider is */
        t->priority = w.prio;
        if (w.text) set_text(t, w.text);
        free(w.text);
    } else if (r == -2 || errno != ENOENT) {
        t->keep = 1;
    }
    pthread_mutex_lock(&lock);
    t->next = tapes;
    tapes = t;
    pthread_mutex_unlock(&lock);
    return (intptr_t)t;
}

intptr_t SETCOMPRESSIONLEVEL(intptr_t h, intptr_t sampleRate, intptr_t sampleSize, intptr_t bitRate)
{
    tape *t = get(h);
    if (!t) return 0;
    if (t->n == 0)      /* the rate of a tape with samples stays as it is */
        t->rate = (sampleRate == 8 && sampleSize == 16 && bitRate == -1) ? 8000 : 11025;
    return put(0);
}

/* length counts the characters of the text and its terminator: length - 1 are kept. */
intptr_t SETTEXT(intptr_t h, const char *text, intptr_t length)
{
    tape *t = get(h);
    size_t i = 0, chars = 0;
    char *kept;
    if (!t) return 0;
    while (text && text[i]) {
        if (((unsigned char)text[i] & 0xC0) != 0x80 && ++chars >= (size_t)length) break;
        i++;
    }
    kept = strndup(text ? text : "", i);
    set_text(t, kept);
    free(kept);
    return put(0);
}

intptr_t SETUPACTION(intptr_t h, intptr_t action, intptr_t hwnd)
{
    tape *t = get(h);
    (void)hwnd;
    if (!t) return 0;
    stop(t);
    if (action == ACT_RECORD || action == ACT_PLAY || action == ACT_REWIND || action == ACT_FFWD) {
        t->action = action;
        t->t0 = now_ns();
        t->done = 0;
        if (action == ACT_RECORD) { t->session = 0; mic_open(); }
    }
    return put(0);
}

intptr_t DOACTION(intptr_t h)
{
    tape *t = get(h);
    int r = 0;
    size_t n;
    if (!t) return 0;
    switch (t->action) {
    case ACT_RECORD:
        r = record_step(t);
        break;
    case ACT_PLAY:
        if (t->pos >= t->n) { t->action = ACT_NONE; r = -1; break; }
        n = due(t);
        if (n > t->n - t->pos) n = t->n - t->pos;
        r = n ? level(t->smp + t->pos, n) : 0;
        t->pos += n;
        break;
    case ACT_REWIND:
        t->pos = t->pos > (size_t)t->rate ? t->pos - t->rate : 0;
        break;
    case ACT_FFWD:
        t->pos = t->n - t->pos > (size_t)t->rate ? t->pos + t->rate : t->n;
        break;
    }
    return put(r);
}

intptr_t STOPTHEBOARD(intptr_t h)
{
    tape *t = get(h);
    if (!t) return 0;
    stop(t);
    return put(0);
}

intptr_t FLUSHRECORDINGBUFFERS(intptr_t h)
{
    tape *t = get(h);
    if (!t) return 0;
    if (t->action == ACT_RECORD) record_step(t);
    return put(tape_write(t));
}

intptr_t CLOSESOUND(intptr_t h)
{
    tape *t = get(h), **pp;
    int r;
    if (!t) return 0;
    stop(t);
    r = tape_write(t);
    for (pp = &tapes; *pp != t; pp = &(*pp)->next) ;
    *pp = t->next;
    pthread_mutex_unlock(&lock);
    for (int i = 0; i < R_SLOTS; i++) free(t->ret[i]);
    free(t->path); free(t->smp); free(t->text); free(t->text16); free(t);
    return r;
}

intptr_t hookWindowProc(intptr_t formHwnd, intptr_t h) { (void)formHwnd; (void)h; return 0; }

intptr_t GETTAPESECONDS(intptr_t h)
{
    tape *t = get(h);
    return t ? put(t->n / t->rate) : 0;
}

intptr_t GETPOSITION(intptr_t h)
{
    tape *t = get(h);
    return t ? put(t->pos / t->rate) : 0;
}

intptr_t SETPOSITION(intptr_t h, intptr_t seconds)
{
    tape *t = get(h);
    if (!t) return 0;
    if (seconds < 0) seconds = 0;
    /* the last whole second (what GETTAPESECONDS shows) means the very end */
    t->pos = (size_t)seconds >= t->n / t->rate ? t->n : (size_t)seconds * t->rate;
    if (t->action == ACT_PLAY) { t->t0 = now_ns(); t->done = 0; }
    return put(0);
}

intptr_t GETRECORDINGSESSIONSECONDS(intptr_t h)
{
    tape *t = get(h);
    return t ? put(t->session / t->rate) : 0;
}

intptr_t GETWORKTYPE(intptr_t h)
{
    tape *t = get(h);
    return t ? put(key_value(t, R_WORKTYPE, "WorkType=")) : 0;
}

intptr_t GETPATIENTID(intptr_t h)
{
    tape *t = get(h);
    return t ? put(key_value(t, R_PATIENT, "PatientID=")) : 0;
}

intptr_t GETDESCRIPTION(intptr_t h)
{
    tape *t = get(h);
    size_t i;
    if (!t) return 0;
    for (i = t->text16 ? t->text16n : 0; i > 0 && t->text16[i - 1] != ';'; i--) ;
    return put(i ? ret16(t, R_DESCR, t->text16 + i, t->text16n - i) : 0);
}

intptr_t GETCREATEDATE(intptr_t h)
{
    tape *t = get(h);
    return t ? put(field(t, R_DATE, AUTHOR_FIELD, 8)) : 0;
}

intptr_t GETCREATETIME(intptr_t h)
{
    tape *t = get(h);
    return t ? put(field(t, R_TIME, AUTHOR_FIELD + 8, 5)) : 0;
}

intptr_t SETPRIORITY(intptr_t h, intptr_t priority)
{
    tape *t = get(h);
    if (!t) return 0;
    t->priority = (int)priority;
    return put(0);
}

intptr_t GETPRIORITY(intptr_t h)
{
    tape *t = get(h);
    return t ? put(t->priority) : 0;
}

/* ---- the rest of the device ---- */

static int encryption_on;

intptr_t setEncryptionOff(void) { encryption_on = 0; return 0; }
intptr_t setEncryptionOn(const char *keyFile) { (void)keyFile; encryption_on = 1; return 0; }

intptr_t getOwnerData(void)
{
    static uint16_t *owner;
    struct passwd *pw = getpwuid(getuid());
    char name[256] = "";
    if (pw) {
        size_t g = pw->pw_gecos ? strcspn(pw->pw_gecos, ",") : 0;
        if (g) snprintf(name, sizeof name, "%.*s", (int)g, pw->pw_gecos);
        else snprintf(name, sizeof name, "%s", pw->pw_name);
    }
    pthread_mutex_lock(&lock);
    free(owner);
    owner = rc_utf16(name, (size_t)-1, NULL);
    pthread_mutex_unlock(&lock);
    return (intptr_t)owner;
}

/* Free megabytes on the file system of the folder; -1 if it cannot be read. */
intptr_t getFreeDiskSpaceForDirectory(const char *dir)
{
    char *p = rc_path(dir);
    struct statvfs s;
    int r = statvfs(*p ? p : ".", &s);
    free(p);
    if (r != 0) return -1;
    return (intptr_t)((unsigned long long)s.f_bavail * s.f_frsize / (1024 * 1024));
}

/* The mixer takes levels 0..100 only; others fail with CANNOT_SET_MIC_VOLUME (5). */
intptr_t SetMicVolume(intptr_t percent)
{
    if (percent < 0 || percent > 100) return 5;
    mic_volume = (int)percent;
    return 0;
}
intptr_t numMixerDevices(void) { return 1; }
int ConnectionMgrConnect(void) { return 1; }
int ConnectionMgrDisconnect(void) { return 1; }
