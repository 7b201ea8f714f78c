/*
 * Stand-in for the Windows wave audio API in winmm.dll (waveIn* / waveOut*), for running ElleFen's
 * VoiceAudioEngine under Mono on Linux (Mono loads lib/libwinmm.so for DllImport "winmm.dll" when
 * LD_LIBRARY_PATH contains lib/). Only the functions VoiceAudioEngine calls, with CALLBACK_FUNCTION.
 * Each open device has a worker thread that sends WIM_OPEN/WIM_DATA/WIM_CLOSE or
 * WOM_OPEN/WOM_DONE/WOM_CLOSE to the callback and marks buffers WHDR_DONE, paced in real time by
 * the format's byte rate; Reset returns all queued buffers as done before it returns.
 * Microphone: blocks come from the raw PCM file named by ELLEFEN_MIC_FILE (read at open; silence when
 * unset or after its end; a name that cannot be opened means "no microphone").
 * Speaker: each played block is appended to ELLEFEN_SPEAKER_FILE (unset: discarded) when it is done.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#pragma pack(push, 1)
typedef struct { uint16_t wFormatTag, nChannels; uint32_t nSamplesPerSec, nAvgBytesPerSec; uint16_t nBlockAlign, wBitsPerSample, cbSize; } WAVEFORMATEX;
#pragma pack(pop)
typedef struct WAVEHDR { char *lpData; uint32_t dwBufferLength, dwBytesRecorded; uintptr_t dwUser; uint32_t dwFlags, dwLoops; struct WAVEHDR *lpNext; uintptr_t reserved; } WAVEHDR;
typedef void (*WAVECALLBACK)(void *h, unsigned msg, uintptr_t inst, uintptr_t p1, uintptr_t p2);

enum { WHDR_DONE = 1, WHDR_PREPARED = 2, WHDR_INQUEUE = 0x10, CALLBACK_FUNCTION = 0x30000,
       MMSYSERR_BADDEVICEID = 2, MMSYSERR_INVALFLAG = 10, WAVERR_BADFORMAT = 32, WAVERR_STILLPLAYING = 33,
       WAVERR_UNPREPARED = 34, WOM_OPEN = 0x3BB, WIM_OPEN = 0x3BE };
/* WOM_OPEN + 1 = CLOSE, + 2 = DONE/DATA; the same for WIM_OPEN. */

typedef struct {
    int input, started, reset, closing;
    WAVECALLBACK cb; uintptr_t inst; unsigned firstMsg;
    FILE *file; uint32_t byteRate; struct timespec clock;
    WAVEHDR *head, *tail;
    pthread_mutex_t m; pthread_cond_t c; pthread_t thread;
} Device;

static void notify(Device *d, unsigned msg, WAVEHDR *h) {
    pthread_mutex_unlock(&d->m);
    d->cb(d, msg, d->inst, (uintptr_t)h, 0);
    pthread_mutex_lock(&d->m);
}

/* Takes the first queued buffer off the queue, marks it done and reports it. */
static void complete(Device *d) {
    WAVEHDR *h = d->head;
    d->head = h->lpNext;
    if (!d->head) d->tail = NULL;
    h->lpNext = NULL;
    h->dwFlags = (h->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    notify(d, d->firstMsg + 2, h);
}

static void *worker(void *arg) {
    Device *d = arg;
    pthread_mutex_lock(&d->m);
    notify(d, d->firstMsg, NULL);
    while (!d->closing) {
        if (d->reset) {
            while (d->head) complete(d);
            d->reset = 0;
            pthread_cond_broadcast(&d->c);
            continue;
        }
        if (!d->started || !d->head) { pthread_cond_wait(&d->c, &d->m); continue; }
        /* The head buffer is done once its length in real time has passed since the last one. */
        WAVEHDR *h = d->head;
        uint64_t ns = (uint64_t)h->dwBufferLength * 1000000000ull / d->byteRate;
        struct timespec due = d->clock;
        due.tv_sec += (time_t)(ns / 1000000000ull);
        due.tv_nsec += (long)(ns % 1000000000ull);
        if (due.tv_nsec >= 1000000000L) { due.tv_sec++; due.tv_nsec -= 1000000000L; }
        if (pthread_cond_timedwait(&d->c, &d->m, &due) == 0) continue;
        d->clock = due;
        if (d->input) {
            size_t n = d->file ? fread(h->lpData, 1, h->dwBufferLength, d->file) : 0;
            memset(h->lpData + n, 0, h->dwBufferLength - n);
            h->dwBytesRecorded = h->dwBufferLength;
        } else if (d->file) {
            fwrite(h->lpData, 1, h->dwBufferLength, d->file);
            fflush(d->file);
        }
        complete(d);
    }
    notify(d, d->firstMsg + 1, NULL);
    pthread_mutex_unlock(&d->m);
    return NULL;
}

static unsigned open_device(Device **out, const WAVEFORMATEX *fmt, uintptr_t cb, uintptr_t inst, uint32_t flags,
                            int input, const char *envName) {
    if ((flags & 0x70000) != CALLBACK_FUNCTION) return MMSYSERR_INVALFLAG;
    if (fmt->wFormatTag != 1 || fmt->nAvgBytesPerSec == 0) return WAVERR_BADFORMAT;
    const char *path = getenv(envName);
    FILE *file = NULL;
    if (path && *path && !(file = fopen(path, input ? "rb" : "ab"))) return MMSYSERR_BADDEVICEID;
    Device *d = calloc(1, sizeof *d);
    d->input = input; d->started = !input; d->file = file; d->byteRate = fmt->nAvgBytesPerSec;
    d->cb = (WAVECALLBACK)cb; d->inst = inst; d->firstMsg = input ? WIM_OPEN : WOM_OPEN;
    clock_gettime(CLOCK_REALTIME, &d->clock);
    pthread_mutex_init(&d->m, NULL);
    pthread_cond_init(&d->c, NULL);
    pthread_create(&d->thread, NULL, worker, d);
    *out = d;
    return 0;
}

static unsigned prepare(WAVEHDR *h) { h->dwFlags = WHDR_PREPARED; return 0; }

static unsigned unprepare(WAVEHDR *h) {
    if (h->dwFlags & WHDR_INQUEUE) return WAVERR_STILLPLAYING;
    h->dwFlags &= ~WHDR_PREPARED;
    return 0;
}

static unsigned enqueue(Device *d, WAVEHDR *h) {
    if (!(h->dwFlags & WHDR_PREPARED)) return WAVERR_UNPREPARED;
    pthread_mutex_lock(&d->m);
    h->dwFlags = (h->dwFlags & ~WHDR_DONE) | WHDR_INQUEUE;
    h->lpNext = NULL;
    if (d->tail) d->tail->lpNext = h; else d->head = h;
    d->tail = h;
    /* Playback starts (and its clock) when a buffer arrives at an idle device. */
    if (!d->input && d->head == h) clock_gettime(CLOCK_REALTIME, &d->clock);
    pthread_cond_broadcast(&d->c);
    pthread_mutex_unlock(&d->m);
    return 0;
}

static unsigned reset(Device *d) {
    pthread_mutex_lock(&d->m);
    if (d->input) d->started = 0;
    d->reset = 1;
    pthread_cond_broadcast(&d->c);
    while (d->reset) pthread_cond_wait(&d->c, &d->m);
    pthread_mutex_unlock(&d->m);
    return 0;
}

static unsigned close_device(Device *d) {
    pthread_mutex_lock(&d->m);
    if (d->head) { pthread_mutex_unlock(&d->m); return WAVERR_STILLPLAYING; }
    d->closing = 1;
    pthread_cond_broadcast(&d->c);
    pthread_mutex_unlock(&d->m);
    pthread_join(d->thread, NULL);
    if (d->file) fclose(d->file);
    pthread_cond_destroy(&d->c);
    pthread_mutex_destroy(&d->m);
    free(d);
    return 0;
}

unsigned waveInOpen(Device **h, unsigned id, const WAVEFORMATEX *f, uintptr_t cb, uintptr_t inst, uint32_t flags) {
    (void)id;
    return open_device(h, f, cb, inst, flags, 1, "ELLEFEN_MIC_FILE");
}
unsigned waveInPrepareHeader(Device *d, WAVEHDR *h, unsigned size) { (void)d; (void)size; return prepare(h); }
unsigned waveInUnprepareHeader(Device *d, WAVEHDR *h, unsigned size) { (void)d; (void)size; return unprepare(h); }
unsigned waveInAddBuffer(Device *d, WAVEHDR *h, unsigned size) { (void)size; return enqueue(d, h); }
unsigned waveInStart(Device *d) {
    pthread_mutex_lock(&d->m);
    if (!d->started) clock_gettime(CLOCK_REALTIME, &d->clock);
    d->started = 1;
    pthread_cond_broadcast(&d->c);
    pthread_mutex_unlock(&d->m);
    return 0;
}
unsigned waveInReset(Device *d) { return reset(d); }
unsigned waveInClose(Device *d) { return close_device(d); }

unsigned waveOutOpen(Device **h, unsigned id, const WAVEFORMATEX *f, uintptr_t cb, uintptr_t inst, uint32_t flags) {
    (void)id;
    return open_device(h, f, cb, inst, flags, 0, "ELLEFEN_SPEAKER_FILE");
}
unsigned waveOutPrepareHeader(Device *d, WAVEHDR *h, unsigned size) { (void)d; (void)size; return prepare(h); }
unsigned waveOutUnprepareHeader(Device *d, WAVEHDR *h, unsigned size) { (void)d; (void)size; return unprepare(h); }
unsigned waveOutWrite(Device *d, WAVEHDR *h, unsigned size) { (void)size; return enqueue(d, h); }
unsigned waveOutReset(Device *d) { return reset(d); }
unsigned waveOutClose(Device *d) { return close_device(d); }
