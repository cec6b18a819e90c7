/*
 * Stand-in for winmm.dll's mciSendStringA: the MCI waveaudio recorder with the sound card and
 * its two microphones, which this machine lacks. Built into libwinmm.so beside the .exe, where
 * Mono finds it for Declare ... Lib "winmm.dll".
 *
 * It handles only the commands the program sends: open new type waveaudio alias A; set A ...
 * channels N samplespersec R ... bitspersample 16; record A; stop A; save A "<path>"; close A.
 * It records for the real time between record and stop. What the microphones hear is the 16-bit
 * PCM stereo wave file named by the environment variable WINMM_STUB_INPUT, played on in a loop
 * from where the last recording stopped; with none, silence. save writes a plain PCM wave file
 * (44-byte header) with backslashes in <path> turned into slashes.
 * Answers 0 on success, MCIERR_UNRECOGNIZED_COMMAND (261) for an unknown command and
 * MCIERR_INVALID_DEVICE_NAME (263) for an alias that is not open.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_FILE_NOT_SAVED 286

static char alias[64];
static int is_open, recording, channels = 1, rate = 11025;
static double started;
static long frames, from;   /* the last recording: its length and where in the input it began */

static short *input;        /* the input's samples, stereo frames */
static long input_frames, played;

static double now(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

static unsigned long le(const unsigned char *p, int n)
{
    unsigned long v = 0;
    while (n--) v = v << 8 | p[n];
    return v;
}

/* Reads the data chunk of the input wave file. */
static void load_input(void)
{
    const char *path = getenv("WINMM_STUB_INPUT");
    unsigned char head[8];
    FILE *f;
    free(input);
    input = NULL;
    input_frames = 0;
    if (!path || !(f = fopen(path, "rb"))) return;
    fseek(f, 12, SEEK_SET);
    while (fread(head, 1, 8, f) == 8) {
        long size = (long)le(head + 4, 4);
        if (memcmp(head, "data", 4) == 0) {
            input = malloc(size);
            input_frames = (long)fread(input, 1, size, f) / 4;
            break;
        }
        fseek(f, size + (size & 1), SEEK_CUR);
    }
    fclose(f);
}

static void put(FILE *f, unsigned long v, int n)
{
    while (n--) { fputc(v & 255, f); v >>= 8; }
}

static int save(const char *arg)
{
    char path[1024];
    char *p;
    long i;
    int c;
    FILE *f;
    while (*arg == ' ' || *arg == '"') arg++;
    snprintf(path, sizeof path, "%s", arg);
    if ((p = strchr(path, '"'))) *p = 0;
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    if (!(f = fopen(path, "wb"))) return MCIERR_FILE_NOT_SAVED;
    load_input();
    fwrite("RIFF", 1, 4, f); put(f, 36 + frames * channels * 2, 4);
    fwrite("WAVEfmt ", 1, 8, f); put(f, 16, 4); put(f, 1, 2); put(f, channels, 2);
    put(f, rate, 4); put(f, rate * channels * 2, 4); put(f, channels * 2, 2); put(f, 16, 2);
    fwrite("data", 1, 4, f); put(f, frames * channels * 2, 4);
    for (i = 0; i < frames; i++)
        for (c = 0; c < channels; c++)
            put(f, input_frames ? (unsigned short)input[((from + i) % input_frames) * 2 + (c & 1)] : 0, 2);
    fclose(f);
    return 0;
}

int mciSendStringA(const char *command, char *ret, unsigned int ret_length, int callback)
{
    char verb[32] = "", name[64] = "", key[32];
    const char *rest;
    int n = 0, value;
    (void)ret; (void)ret_length; (void)callback;

    if (sscanf(command, "%31s %63s %n", verb, name, &n) < 2) return MCIERR_UNRECOGNIZED_COMMAND;
    rest = command + n;

    if (strcmp(verb, "open") == 0) {
        const char *a = strstr(command, " alias ");
        if (strcmp(name, "new") != 0 || !strstr(command, "type waveaudio") || !a) return MCIERR_UNRECOGNIZED_COMMAND;
        sscanf(a + 7, "%63s", alias);
        is_open = 1; recording = 0; frames = 0;
        return 0;
    }
    if (strcmp(verb, "set") && strcmp(verb, "record") && strcmp(verb, "stop")
        && strcmp(verb, "save") && strcmp(verb, "close")) return MCIERR_UNRECOGNIZED_COMMAND;
    if (!is_open || strcmp(name, alias) != 0) return MCIERR_INVALID_DEVICE_NAME;

    if (strcmp(verb, "set") == 0) {
        while (sscanf(rest, "%31s %n", key, &n) == 1) {
            rest += n;
            if (strcmp(key, "channels") == 0 && sscanf(rest, "%d %n", &value, &n) == 1) { channels = value; rest += n; }
            else if (strcmp(key, "samplespersec") == 0 && sscanf(rest, "%d %n", &value, &n) == 1) { rate = value; rest += n; }
        }
    } else if (strcmp(verb, "record") == 0) {
        recording = 1;
        started = now();
    } else if (strcmp(verb, "stop") == 0) {
        if (recording) {
            from = played;
            frames = (long)((now() - started) * rate);
            played += frames;
            recording = 0;
        }
    } else if (strcmp(verb, "save") == 0) {
        return save(rest);
    } else {
        is_open = 0;
    }
    return 0;
}
