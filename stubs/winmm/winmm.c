/* Stand-in for winmm.dll's mciSendStringA, as SA_AudioPlay's clsPlayer calls it. It carries out
 * the MCI strings open "<file>" alias A, play A, status A length, status A position, stop A and
 * close A for WAV files. There is no sound device here, so nothing is heard: the length comes
 * from the WAV header and the position from the time since play (both in milliseconds). */
#include <pthread.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_INVALID_FILE 296
#define MCIERR_OUT_OF_MEMORY 264
#define SLOTS 64

struct device { char alias[128]; long length; double started; long stopped_at; int playing; };
static struct device devices[SLOTS];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static double now_ms(void) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000.0 + ts.tv_nsec / 1e6;
}

static struct device *find(const char *alias) {
    for (int i = 0; i < SLOTS; i++)
        if (devices[i].alias[0] && strcmp(devices[i].alias, alias) == 0) return &devices[i];
    return NULL;
}

static unsigned long le(const unsigned char *p, int n) {
    unsigned long v = 0;
    while (n--) v = (v << 8) | p[n];
    return v;
}

/* Length in ms of a RIFF/WAVE file: the data chunk's size over the fmt chunk's byte rate. */
static int wav_length(const char *path, long *length) {
    FILE *f = fopen(path, "rb");
    unsigned char head[12], chunk[8], fmt[16];
    unsigned long rate = 0;
    if (!f) return MCIERR_FILE_NOT_FOUND;
    if (fread(head, 1, 12, f) != 12 || memcmp(head, "RIFF", 4) || memcmp(head + 8, "WAVE", 4)) {
        fclose(f);
        return MCIERR_INVALID_FILE;
    }
    while (fread(chunk, 1, 8, f) == 8) {
        unsigned long size = le(chunk + 4, 4);
        if (!memcmp(chunk, "fmt ", 4) && size >= 16) {
            if (fread(fmt, 1, 16, f) != 16) break;
            rate = le(fmt + 8, 4);
            size -= 16;
        } else if (!memcmp(chunk, "data", 4) && rate) {
            fclose(f);
            *length = (long)(size * 1000.0 / rate);
            return 0;
        }
        if (fseek(f, (long)(size + (size & 1)), SEEK_CUR)) break;
    }
    fclose(f);
    return MCIERR_INVALID_FILE;
}

static int run(const char *cmd, char *ret, int retlen) {
    char verb[16], rest[1024], alias[128], item[32];
    struct device *d;
    if (sscanf(cmd, "%15s %1023[^\n]", verb, rest) != 2) return MCIERR_UNRECOGNIZED_COMMAND;
    if (!strcmp(verb, "open")) {
        char path[1024];
        long length;
        int err;
        if (sscanf(rest, "\"%1023[^\"]\" alias %127s", path, alias) != 2) return MCIERR_UNRECOGNIZED_COMMAND;
        if (find(alias)) return MCIERR_INVALID_DEVICE_NAME;
        if ((err = wav_length(path, &length))) return err;
        for (int i = 0; i < SLOTS; i++)
            if (!devices[i].alias[0]) {
                memset(&devices[i], 0, sizeof devices[i]);
                strcpy(devices[i].alias, alias);
                devices[i].length = length;
                return 0;
            }
        return MCIERR_OUT_OF_MEMORY;
    }
    if (sscanf(rest, "%127s %31s", alias, item) < 1 || !(d = find(alias))) return MCIERR_INVALID_DEVICE_NAME;
    if (!strcmp(verb, "play")) {
        d->started = now_ms() - d->stopped_at;
        d->playing = 1;
    } else if (!strcmp(verb, "stop")) {
        if (d->playing) d->stopped_at = (long)(now_ms() - d->started);
        d->playing = 0;
    } else if (!strcmp(verb, "close")) {
        d->alias[0] = 0;
    } else if (!strcmp(verb, "status")) {
        long value;
        if (!strcmp(item, "length")) value = d->length;
        else if (!strcmp(item, "position")) value = d->playing ? (long)(now_ms() - d->started) : d->stopped_at;
        else return MCIERR_UNRECOGNIZED_COMMAND;
        if (value > d->length) value = d->length;
        if (ret && retlen > 0) snprintf(ret, retlen, "%ld", value);
    } else {
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    return 0;
}

int mciSendStringA(const char *command, char *ret, int retlen, int callback) {
    int err;
    (void)callback;
    pthread_mutex_lock(&lock);
    err = run(command, ret, retlen);
    pthread_mutex_unlock(&lock);
    return err;
}
