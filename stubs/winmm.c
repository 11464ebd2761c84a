/* Stand-in for the Windows DLLs that AudioRecPlay declares: winmm.dll (mciSendStringA,
 * waveInGetNumDevs, waveInGetDevCapsA) and kernel32.dll (GetShortPathNameA), built by the Makefile
 * into libwinmm.so and libkernel32.so for Mono. MCI waveaudio on PCM WAV files and recordings, and
 * mpegvideo through Debian's lame --decode; times in milliseconds.
 * Speaker: playing moves the position with the clock; WINMM_OUTPUT, if set, names a 16-bit stereo
 * WAV that what is played is appended to, scaled by the volumes.
 * Microphone: each PCM WAV in WINMM_INPUT (separated by ':') is an input device that loops its file
 * in real time from when the library is loaded. */
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

#define MCI_ERROR 1
#define MAX_ALIASES 32
#define MAX_DEVICES 16

extern char **environ;

typedef struct { int channels, bits, rate; long frames; unsigned char *data; } Sound;

enum { STOPPED, PLAYING, PAUSED, RECORDING };
static const char *mode_names[] = { "stopped", "playing", "paused", "recording" };

typedef struct {
    char name[128];
    Sound s;
    int mode, input, volume, left, right;
    double pos, from, to, t0; /* ms; t0 is the clock when playing or recording began */
    long spoken;              /* frames already appended to WINMM_OUTPUT */
} Alias;

static Alias *aliases[MAX_ALIASES];
static Sound devices[MAX_DEVICES];
static char device_names[MAX_DEVICES][32];
static int num_devices;
static double loaded_at;

static double now_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000.0 + t.tv_nsec / 1e6;
}

static void unix_path(char *dst, const char *src, size_t size) {
    snprintf(dst, size, "%s", src);
    for (; *dst; dst++) if (*dst == '\\') *dst = '/';
}

static unsigned get_le(const unsigned char *p, int n) {
    unsigned v = 0;
    while (n--) v = v << 8 | p[n];
    return v;
}

static void put_le(unsigned char *p, unsigned v, int n) {
    for (int i = 0; i < n; i++) p[i] = v >> 8 * i;
}

static int sample(const Sound *s, long frame, int ch) {
    const unsigned char *p = s->data + (frame * s->channels + ch) * (s->bits / 8);
    return s->bits == 16 ? (short)get_le(p, 2) : (p[0] - 128) << 8;
}

static void put_sample(Sound *s, long frame, int ch, int v) {
    unsigned char *p = s->data + (frame * s->channels + ch) * (s->bits / 8);
    if (s->bits == 16) put_le(p, v, 2); else *p = (v >> 8) + 128;
}

/* A sample of d in the given channels: stereo mixes down to mono, mono doubles. */
static int input_sample(const Sound *d, long frame, int ch, int channels) {
    if (d->channels == channels) return sample(d, frame, ch);
    return channels == 1 ? (sample(d, frame, 0) + sample(d, frame, 1)) / 2 : sample(d, frame, 0);
}

static double length_ms(const Sound *s) { return s->frames * 1000.0 / s->rate; }
static long frame_at(const Sound *s, double ms) { return (long)(ms * s->rate / 1000); }

static void wav_header(unsigned char *h, const Sound *s, unsigned data_size) {
    int align = s->channels * s->bits / 8;
    memcpy(h, "RIFF\0\0\0\0WAVEfmt \x10\0\0\0\x01\0", 22);
    put_le(h + 4, 36 + data_size, 4);
    put_le(h + 22, s->channels, 2);
    put_le(h + 24, s->rate, 4);
    put_le(h + 28, s->rate * align, 4);
    put_le(h + 32, align, 2);
    put_le(h + 34, s->bits, 2);
    memcpy(h + 36, "data", 4);
    put_le(h + 40, data_size, 4);
}

/* RIFF WAVE PCM only, 8 or 16 bits, mono or stereo. */
static int load_wav(const char *path, Sound *s) {
    FILE *f = fopen(path, "rb");
    unsigned char h[12], fmt[16];
    int ok = 0, have_fmt = 0;
    if (!f) return 0;
    if (fread(h, 1, 12, f) == 12 && !memcmp(h, "RIFF", 4) && !memcmp(h + 8, "WAVE", 4))
        while (!ok && fread(h, 1, 8, f) == 8) {
            unsigned size = get_le(h + 4, 4), align;
            if (!memcmp(h, "fmt ", 4) && size >= 16 && fread(fmt, 1, 16, f) == 16) {
                s->channels = get_le(fmt + 2, 2);
                s->rate = get_le(fmt + 4, 4);
                s->bits = get_le(fmt + 14, 2);
                have_fmt = get_le(fmt, 2) == 1 && (s->channels == 1 || s->channels == 2) &&
                           (s->bits == 8 || s->bits == 16) && s->rate > 0;
                fseek(f, size - 16 + (size & 1), SEEK_CUR);
            } else if (!memcmp(h, "data", 4) && have_fmt) {
                align = s->channels * s->bits / 8;
                s->data = malloc(size + 1);
                s->frames = fread(s->data, align, size / align, f);
                ok = 1;
            } else {
                fseek(f, size + (size & 1), SEEK_CUR);
            }
        }
    fclose(f);
    return ok;
}

static int decode_mp3(const char *path, Sound *s) {
    char tmp[] = "/tmp/winmm-XXXXXX";
    char *argv[] = { "lame", "--decode", "--quiet", (char *)path, tmp, NULL };
    pid_t pid;
    int status, ok;
    close(mkstemp(tmp));
    if (posix_spawnp(&pid, "lame", NULL, NULL, argv, environ) == 0) waitpid(pid, &status, 0);
    ok = load_wav(tmp, s); /* lame leaves the file empty when it can't decode */
    unlink(tmp);
    return ok;
}

__attribute__((constructor)) static void load_devices(void) {
    char list[4096], *save, *path;
    loaded_at = now_ms();
    snprintf(list, sizeof list, "%s", getenv("WINMM_INPUT") ? getenv("WINMM_INPUT") : "");
    for (path = strtok_r(list, ":", &save); path && num_devices < MAX_DEVICES; path = strtok_r(NULL, ":", &save)) {
        if (!load_wav(path, &devices[num_devices]) || !devices[num_devices].frames) continue;
        snprintf(device_names[num_devices++], 32, "%s", strrchr(path, '/') ? strrchr(path, '/') + 1 : path);
    }
}

static const Sound *device_of(const Alias *a) {
    int d = a->input < 0 ? 0 : a->input;
    return d < num_devices ? &devices[d] : NULL;
}

/* A device loops its file: frame f since loaded_at is this frame of it. */
static long looped(const Sound *d, long f) {
    f %= d->frames;
    return f < 0 ? f + d->frames : f;
}

/* Appends the frames played since the last call to WINMM_OUTPUT. */
static void speak(Alias *a, long upto) {
    const char *out = getenv("WINMM_OUTPUT");
    Sound st = { 2, 16, a->s.rate, 0, NULL };
    unsigned char h[44], b[4];
    FILE *f;
    if (out && *out && upto > a->spoken && ((f = fopen(out, "r+b")) || (f = fopen(out, "w+b")))) {
        long size;
        fseek(f, 0, SEEK_END);
        if ((size = ftell(f)) < 44) size = 44;
        fseek(f, size, SEEK_SET);
        for (long i = a->spoken; i < upto; i++) {
            for (int ch = 0; ch < 2; ch++)
                put_le(b + 2 * ch, (long)input_sample(&a->s, i, ch, 2) * a->volume / 1000 * (ch ? a->right : a->left) / 1000, 2);
            fwrite(b, 1, 4, f);
        }
        wav_header(h, &st, size - 44 + (upto - a->spoken) * 4);
        fseek(f, 0, SEEK_SET);
        fwrite(h, 1, 44, f);
        fclose(f);
    }
    a->spoken = upto;
}

static void update(Alias *a) {
    if (a->mode != PLAYING) return;
    a->pos = a->from + now_ms() - a->t0;
    if (a->pos >= a->to) {
        a->pos = a->to;
        a->mode = STOPPED;
    }
    speak(a, frame_at(&a->s, a->pos));
}

/* Ends a recording: the frames that passed on the device since record, in the alias's format. */
static void take_recording(Alias *a) {
    const Sound *d = device_of(a);
    Sound *s = &a->s;
    long n = frame_at(s, now_ms() - a->t0), start = s->frames;
    s->data = realloc(s->data, (start + n) * s->channels * s->bits / 8 + 1);
    for (long k = 0; k < n; k++)
        for (int ch = 0; ch < s->channels; ch++)
            put_sample(s, start + k, ch, input_sample(d, looped(d, frame_at(d, a->t0 - loaded_at + k * 1000.0 / s->rate)), ch, s->channels));
    s->frames += n;
    a->pos = length_ms(s);
    a->mode = STOPPED;
}

/* The peak of the device's last 50 ms in the alias's format; stereo packs the right peak high. */
static unsigned level(const Alias *a) {
    const Sound *d = device_of(a);
    int peak[2] = { 0, 0 };
    long last;
    if (!d) return 0;
    last = frame_at(d, now_ms() - loaded_at);
    for (long i = last - d->rate / 20; i < last; i++)
        for (int ch = 0; ch < a->s.channels; ch++) {
            int v = abs(input_sample(d, looped(d, i), ch, a->s.channels));
            if (v > peak[ch]) peak[ch] = v > 32767 ? 32767 : v;
        }
    if (a->s.bits == 8) peak[0] >>= 8, peak[1] >>= 8;
    return (unsigned)peak[0] | (unsigned)peak[1] << 16;
}

static Alias *find(const char *name) {
    for (int i = 0; i < MAX_ALIASES; i++)
        if (aliases[i] && !strcasecmp(aliases[i]->name, name)) return aliases[i];
    return NULL;
}

/* A quoted file name is one word. */
static int split(const char *cmd, char *buf, size_t size, char **words, int max) {
    int n = 0;
    char *p = buf;
    snprintf(buf, size, "%s", cmd);
    while (n < max) {
        while (*p == ' ' || *p == '\t') p++;
        if (!*p) break;
        if (*p == '"') {
            words[n++] = ++p;
            p += strcspn(p, "\"");
        } else {
            words[n++] = p;
            p += strcspn(p, " \t");
        }
        if (*p) *p++ = 0;
    }
    return n;
}

static int is(const char *word, const char *keyword) { return word && !strcasecmp(word, keyword); }

static int mci_open(char **w, int n) {
    Alias *a;
    char path[4096];
    int i, slot;
    if (n != 6 || !is(w[2], "type") || !is(w[4], "alias") || find(w[5])) return MCI_ERROR;
    for (slot = 0; slot < MAX_ALIASES && aliases[slot]; slot++) {}
    if (slot == MAX_ALIASES) return MCI_ERROR;
    a = calloc(1, sizeof *a);
    a->input = -1;
    a->volume = a->left = a->right = 1000;
    unix_path(path, w[1], sizeof path);
    if (is(w[3], "waveaudio") && is(w[1], "new")) {
        a->s = (Sound){ 1, 8, 11025, 0, NULL };
        i = 1;
    } else if (is(w[3], "waveaudio")) {
        i = load_wav(path, &a->s);
    } else {
        i = is(w[3], "mpegvideo") && decode_mp3(path, &a->s);
    }
    if (!i) {
        free(a->s.data);
        free(a);
        return MCI_ERROR;
    }
    snprintf(a->name, sizeof a->name, "%s", w[5]);
    aliases[slot] = a;
    return 0;
}

static int answer(char *ret, int size, const char *text) {
    if (size > 0) snprintf(ret, size, "%s", text);
    return 0;
}

static int number(const char *word, long *v) {
    char *end;
    if (!word) return 0;
    *v = strtol(word, &end, 10);
    return *word && !*end;
}

int mciSendStringA(const char *cmd, char *ret, int size, int callback) {
    char buf[4096], text[32], *w[16];
    int n = split(cmd, buf, sizeof buf, w, 16);
    long v;
    Alias *a;
    (void)callback;
    if (n >= 1 && is(w[0], "open")) return mci_open(w, n);
    if (n < 2 || !(a = find(w[1]))) return MCI_ERROR;
    update(a);
    if (is(w[0], "close")) {
        for (int i = 0; i < MAX_ALIASES; i++) if (aliases[i] == a) aliases[i] = NULL;
        free(a->s.data);
        free(a);
    } else if (is(w[0], "status") && n == 3) {
        double recorded = a->mode == RECORDING ? now_ms() - a->t0 : -1;
        if (is(w[2], "mode")) return answer(ret, size, mode_names[a->mode]);
        if (is(w[2], "level")) snprintf(text, sizeof text, "%u", level(a));
        else if (is(w[2], "length")) snprintf(text, sizeof text, "%ld", (long)(recorded >= 0 ? recorded : length_ms(&a->s)));
        else if (is(w[2], "position")) snprintf(text, sizeof text, "%ld", (long)(recorded >= 0 ? recorded : a->pos));
        else return MCI_ERROR;
        return answer(ret, size, text);
    } else if (is(w[0], "set") && n == 5 && is(w[2], "time") && is(w[3], "format")) {
        return is(w[4], "milliseconds") ? 0 : MCI_ERROR;
    } else if (is(w[0], "set") && n == 4 && is(w[2], "input") && number(w[3], &v)) {
        if (v >= num_devices) return MCI_ERROR;
        a->input = v;
    } else if (is(w[0], "set") && n > 2 && n % 2 == 0) {
        Sound s = a->s;
        for (int i = 2; i < n; i += 2) {
            if (!number(w[i + 1], &v)) return MCI_ERROR;
            if (is(w[i], "channels")) s.channels = v;
            else if (is(w[i], "bitspersample")) s.bits = v;
            else if (is(w[i], "samplespersec")) s.rate = v;
            else if (!is(w[i], "alignment") && !is(w[i], "bytespersec")) return MCI_ERROR;
        }
        if ((s.channels != 1 && s.channels != 2) || (s.bits != 8 && s.bits != 16) || s.rate <= 0 || a->s.frames) return MCI_ERROR;
        a->s = s;
    } else if (is(w[0], "play") && a->mode != RECORDING) {
        a->from = a->pos;
        a->to = length_ms(&a->s);
        for (int i = 2; i < n; i += 2) {
            if (!number(w[i + 1], &v) || v > length_ms(&a->s)) return MCI_ERROR;
            if (is(w[i], "from")) a->from = v;
            else if (is(w[i], "to")) a->to = v;
            else return MCI_ERROR;
        }
        a->pos = a->from;
        a->t0 = now_ms();
        a->spoken = frame_at(&a->s, a->from);
        a->mode = a->from < a->to ? PLAYING : STOPPED;
    } else if (is(w[0], "pause") && n == 2) {
        if (a->mode == PLAYING) a->mode = PAUSED;
    } else if (is(w[0], "resume") && n == 2) {
        if (a->mode != PAUSED) return 0;
        a->from = a->pos;
        a->t0 = now_ms();
        a->mode = PLAYING;
    } else if (is(w[0], "stop") && n == 2) {
        if (a->mode == RECORDING) take_recording(a);
        a->mode = STOPPED;
    } else if (is(w[0], "seek") && n == 4 && is(w[2], "to")) {
        if (is(w[3], "start")) a->pos = 0;
        else if (is(w[3], "end")) a->pos = length_ms(&a->s);
        else if (number(w[3], &v) && v >= 0 && v <= length_ms(&a->s)) a->pos = v;
        else return MCI_ERROR;
        a->mode = STOPPED;
    } else if (is(w[0], "setaudio") && n >= 5 && is(w[n - 2], "to") && number(w[n - 1], &v) && v >= 0 && v <= 1000) {
        if (n == 5 && is(w[2], "volume")) a->volume = v;
        else if (n == 6 && is(w[2], "left") && is(w[3], "volume")) a->left = v;
        else if (n == 6 && is(w[2], "right") && is(w[3], "volume")) a->right = v;
        else return MCI_ERROR;
    } else if (is(w[0], "record") && n == 2) {
        if (!device_of(a) || a->mode != STOPPED) return MCI_ERROR;
        a->t0 = now_ms();
        a->mode = RECORDING;
    } else if (is(w[0], "save") && n == 3) {
        char path[4096];
        unsigned char h[44];
        FILE *f;
        unix_path(path, w[2], sizeof path);
        if (a->mode == RECORDING || !(f = fopen(path, "wb"))) return MCI_ERROR;
        wav_header(h, &a->s, a->s.frames * a->s.channels * a->s.bits / 8);
        fwrite(h, 1, 44, f);
        fwrite(a->s.data, a->s.channels * a->s.bits / 8, a->s.frames, f);
        return fclose(f) ? MCI_ERROR : 0;
    } else {
        return MCI_ERROR;
    }
    return 0;
}

int waveInGetNumDevs(void) { return num_devices; }

typedef struct {
    short wMid, wPid;
    int vDriverVersion;
    char szPname[32];
    int dwFormats;
    short wChannels, wReserved1;
} WAVEINCAPS;

int waveInGetDevCapsA(int device, WAVEINCAPS *caps, int size) {
    if (device < 0 || device >= num_devices || size < (int)sizeof *caps) return MCI_ERROR;
    memset(caps, 0, sizeof *caps);
    memcpy(caps->szPname, device_names[device], 32);
    caps->wChannels = devices[device].channels;
    return 0;
}

/* The path itself and its length when it exists, else 0. */
int GetShortPathNameA(const char *long_path, char *short_path, int size) {
    char path[4096];
    struct stat st;
    int n = strlen(long_path);
    unix_path(path, long_path, sizeof path);
    if (stat(path, &st)) return 0;
    if (n >= size) return n + 1;
    memcpy(short_path, long_path, n + 1);
    return n;
}
