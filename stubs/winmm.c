/* Stand-in for the sound device of winmm.dll (loaded by Mono as libwinmm.so through
 * LD_LIBRARY_PATH) for NAudio's WaveOutEvent. A written buffer is taken and marked done at
 * once; WaveOutEvent's own wait paces playback at real time. Nothing reaches a speaker. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

#define MMSYSERR_NOERROR 0
#define MMSYSERR_INVALHANDLE 5
#define WAVERR_BADFORMAT 32
#define WHDR_DONE 0x1
#define WHDR_PREPARED 0x2
#define WHDR_INQUEUE 0x10

typedef struct {
    uint16_t wFormatTag, nChannels;
    uint32_t nSamplesPerSec, nAvgBytesPerSec;
    uint16_t nBlockAlign, wBitsPerSample, cbSize;
} __attribute__((packed)) WAVEFORMATEX;

typedef struct {
    char *lpData;
    uint32_t dwBufferLength, dwBytesRecorded;
    uintptr_t dwUser;
    uint32_t dwFlags, dwLoops;
    void *lpNext;
    uintptr_t reserved;
} WAVEHDR;

typedef struct { uint64_t bytesPlayed; uint32_t volume; } Device;

int waveOutOpen(Device **handle, intptr_t device, const WAVEFORMATEX *format, intptr_t callback,
                intptr_t instance, uint32_t flags) {
    (void)callback; (void)instance;
    fprintf(stderr, "winmm stand-in: waveOutOpen device=%ld tag=%u channels=%u rate=%u bits=%u flags=0x%x\n",
            (long)device, format->wFormatTag, format->nChannels, format->nSamplesPerSec,
            format->wBitsPerSample, flags);
    /* A stereo device: a plain WAVEFORMATEX with more than two channels is refused. */
    if (format->nChannels > 2) { *handle = NULL; return WAVERR_BADFORMAT; }
    *handle = calloc(1, sizeof(Device));
    (*handle)->volume = 0xFFFFFFFF;
    return MMSYSERR_NOERROR;
}

int waveOutClose(Device *device) {
    if (!device) return MMSYSERR_INVALHANDLE;
    fprintf(stderr, "winmm stand-in: waveOutClose bytes played=%llu\n", (unsigned long long)device->bytesPlayed);
    free(device);
    return MMSYSERR_NOERROR;
}

int waveOutPrepareHeader(Device *device, WAVEHDR *header, uint32_t size) {
    (void)device; (void)size;
    header->dwFlags |= WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

int waveOutUnprepareHeader(Device *device, WAVEHDR *header, uint32_t size) {
    (void)device; (void)size;
    header->dwFlags &= ~WHDR_PREPARED;
    return MMSYSERR_NOERROR;
}

int waveOutWrite(Device *device, WAVEHDR *header, uint32_t size) {
    (void)size;
    if (!device) return MMSYSERR_INVALHANDLE;
    device->bytesPlayed += header->dwBufferLength;
    header->dwFlags = (header->dwFlags | WHDR_DONE) & ~WHDR_INQUEUE;
    return MMSYSERR_NOERROR;
}

int waveOutReset(Device *device) { return device ? MMSYSERR_NOERROR : MMSYSERR_INVALHANDLE; }
int waveOutPause(Device *device) { return device ? MMSYSERR_NOERROR : MMSYSERR_INVALHANDLE; }
int waveOutRestart(Device *device) { return device ? MMSYSERR_NOERROR : MMSYSERR_INVALHANDLE; }

/* WaveOutEvent sets the volume before the device is open; that handle is zero. */
int waveOutSetVolume(Device *device, uint32_t volume) {
    if (device) device->volume = volume;
    return MMSYSERR_NOERROR;
}

int waveOutGetVolume(Device *device, uint32_t *volume) {
    *volume = device ? device->volume : 0xFFFFFFFF;
    return MMSYSERR_NOERROR;
}
