/*
 * Stand-in for the native rnnoise denoiser library, built only for the tests (librnnoise.so).
 * It exports the three functions RNNoiseNative imports. It does not denoise: each 480-sample
 * frame (48 kHz, 16-bit integer range) comes out one frame later, unchanged, the way the real
 * library's output lags its input by one frame; the voice probability is worked out from the
 * frame's level. On Windows the user installs the real rnnoise library beside the program.
 */
#include <math.h>
#include <stdlib.h>
#include <string.h>

#define FRAME_SIZE 480

typedef struct DenoiseState {
    float prev[FRAME_SIZE];
} DenoiseState;

DenoiseState *rnnoise_create(void *model)
{
    (void)model;
    return calloc(1, sizeof(DenoiseState));
}

void rnnoise_destroy(DenoiseState *st)
{
    free(st);
}

float rnnoise_process_frame(DenoiseState *st, float *out, const float *in)
{
    float cur[FRAME_SIZE];
    double sum = 0.0, db;
    int i;
    for (i = 0; i < FRAME_SIZE; i++) {
        cur[i] = in[i];
        sum += (double)in[i] * in[i];
    }
    memcpy(out, st->prev, sizeof cur);
    memcpy(st->prev, cur, sizeof cur);
    /* Level in dB below 16-bit full scale: -60 dB or quieter gives 0, -20 dB or louder gives 1. */
    db = 10.0 * log10(sum / FRAME_SIZE / (32768.0 * 32768.0) + 1e-12);
    db = (db + 60.0) / 40.0;
    return (float)(db < 0.0 ? 0.0 : db > 1.0 ? 1.0 : db);
}
