/* Stand-in for the native video players that MeltaVex drives: RentelinWMFVideo.dll (Media
 * Foundation, one player per handle, exports RentelinWMFVideo_*) and DS_VideoDLL.dll (DirectShow,
 * one global player, no handle). Both are built from this file by NativePlayers.targets.
 * It plays uncompressed YUV4MPEG2 files (.y4m, 8-bit 4:2:0) and writes the frame at the position
 * as B8G8R8A8 with B = G = R = Y and A = 255. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

enum { PLAYING, PAUSED, STOPPED };

typedef struct {
    FILE *file;
    long header, frame_size; /* the bytes before the first frame; "FRAME\n" and its planes */
    int width, height, frames;
    double rate, start, since; /* frames a second; the position at since, a monotonic time */
    int status;
    int error; /* a pending error, with its codes */
    uint16_t code;
    int32_t hr;
    uint8_t *luma;
    uint32_t *pixels;
} player;

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

static void fail(player *p, uint16_t code, int32_t hr) {
    p->error = 1;
    p->code = code;
    p->hr = hr;
}

static void unload(player *p) {
    if (p->file) fclose(p->file);
    free(p->luma);
    free(p->pixels);
    p->file = NULL;
    p->luma = NULL;
    p->pixels = NULL;
    p->width = p->height = p->frames = 0;
    p->start = 0;
    p->status = STOPPED;
}

/* name is a narrow (UTF-8) path, as fopen takes it. */
static int load(player *p, const char *name) {
    char line[512], *save;
    unload(p);
    int w = 0, h = 0;
    unsigned num = 0, den = 0;
    FILE *f = fopen(name, "rb");
    if (f && fgets(line, sizeof line, f) && strncmp(line, "YUV4MPEG2 ", 10) == 0)
        for (char *t = strtok_r(line + 10, " \n", &save); t; t = strtok_r(NULL, " \n", &save)) {
            if (*t == 'W') w = atoi(t + 1);
            else if (*t == 'H') h = atoi(t + 1);
            else if (*t == 'F') sscanf(t + 1, "%u:%u", &num, &den);
            else if (*t == 'C' && strncmp(t + 1, "420", 3) != 0) w = 0;
        }
    if (w <= 0 || h <= 0 || num == 0 || den == 0) {
        if (f) fclose(f);
        fail(p, 4, (int32_t)0xC00D36C4); /* source not supported */
        return 4;
    }
    p->file = f;
    p->header = ftell(f);
    p->frame_size = 6 + (long)w * h + 2L * ((w + 1) / 2) * ((h + 1) / 2);
    fseek(f, 0, SEEK_END);
    p->frames = (ftell(f) - p->header) / p->frame_size;
    p->width = w;
    p->height = h;
    p->rate = (double)num / den;
    p->luma = malloc((size_t)w * h);
    p->pixels = malloc((size_t)w * h * 4);
    return 0;
}

/* path is UTF-16, as the managed side marshals it for the wide entries. */
static int load_wide(player *p, const uint16_t *path) {
    char name[4096];
    size_t n = 0;
    for (; *path && n + 4 < sizeof name; path++) {
        uint32_t c = *path;
        if (c >= 0xD800 && c < 0xDC00 && path[1] >= 0xDC00 && path[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++path - 0xDC00);
        if (c < 0x80) name[n++] = c;
        else {
            static const uint8_t lead[] = { 0, 0xC0, 0xE0, 0xF0 };
            int extra = c < 0x800 ? 1 : c < 0x10000 ? 2 : 3;
            name[n++] = lead[extra] | c >> 6 * extra;
            while (extra--) name[n++] = 0x80 | (c >> 6 * extra & 0x3F);
        }
    }
    name[n] = 0;
    return load(p, name);
}

static double length(player *p) { return p->frames ? p->frames / p->rate : 0; }

/* The start position plus the time since play while playing, held at the end. */
static double position(player *p) {
    double pos = p->start + (p->status == PLAYING ? now() - p->since : 0);
    return p->frames && pos > length(p) ? length(p) : pos;
}

static void seek(player *p, double pos) {
    p->start = pos;
    p->since = now();
}

static void play(player *p, double pos) {
    seek(p, pos);
    p->status = PLAYING;
}

static void pause_at_position(player *p) {
    p->start = position(p);
    p->status = PAUSED;
}

static void stop(player *p) {
    p->start = 0;
    p->status = STOPPED;
}

/* The frame at the position, or NULL when there is none. */
static uint32_t *frame(player *p) {
    if (p->frames == 0) return NULL;
    long i = (long)(position(p) * p->rate + 1e-9);
    if (i >= p->frames) i = p->frames - 1;
    if (i < 0) i = 0;
    size_t n = (size_t)p->width * p->height;
    fseek(p->file, p->header + i * p->frame_size + 6, SEEK_SET);
    if (fread(p->luma, 1, n, p->file) != n) return NULL;
    for (size_t k = 0; k < n; k++) p->pixels[k] = 0xFF000000u | p->luma[k] * 0x010101u;
    return p->pixels;
}

static void *copy_frame(player *p, void *target) {
    uint32_t *f = frame(p);
    if (f && target) memcpy(target, f, (size_t)p->width * p->height * 4);
    return f;
}

/* Media Foundation: a player per handle. */
player *RentelinWMFVideo_new_videoplayer(void *d3d11Device, uint32_t format) {
    player *p = calloc(1, sizeof *p);
    p->status = STOPPED;
    if (d3d11Device == NULL || format != 87) fail(p, 1, (int32_t)0x80070057); /* invalid argument */
    return p;
}
int RentelinWMFVideo_load_content(player *p, const char *path) { return load(p, path); }
int RentelinWMFVideo_load_contentw(player *p, const uint16_t *path) { return load_wide(p, path); }
int RentelinWMFVideo_unload_content(player *p) { unload(p); return 0; }
int RentelinWMFVideo_play_content(player *p, double pos) { play(p, pos); return 0; }
int RentelinWMFVideo_stop_content(player *p) { stop(p); return 0; }
int RentelinWMFVideo_pause_content(player *p) { pause_at_position(p); return 0; }
int RentelinWMFVideo_set_position(player *p, double time) { seek(p, time); return 0; }
int RentelinWMFVideo_get_length(player *p, double *time) { *time = length(p); return 0; }
int RentelinWMFVideo_grab_frame(player *p, void *texture) { return texture && copy_frame(p, texture) ? 0 : 1; }
int RentelinWMFVideo_get_size(player *p, int *width, int *height) { *width = p->width; *height = p->height; return 0; }
int RentelinWMFVideo_get_status(player *p, int *status) { *status = p->status; return 0; }
int RentelinWMFVideo_get_pos(player *p, double *pos) { *pos = position(p); return 0; }
int RentelinWMFVideo_delete_videoplayer(player *p) { unload(p); free(p); return 0; }
int RentelinWMFVideo_get_last_error(player *p, uint16_t *code, int32_t *hr) {
    int pending = p->error;
    if (pending) {
        *code = p->code;
        *hr = p->hr;
        p->error = 0;
    }
    return pending;
}

/* DirectShow: one global player. */
static player ds = { .status = STOPPED };
int load_content(const uint16_t *path) { return load_wide(&ds, path); }
int get_size(int *width, int *height) { *width = ds.width; *height = ds.height; return 0; }
int unload_content(void) { unload(&ds); return 0; }
int destroy_content(void) { unload(&ds); ds.error = 0; return 0; }
int update(void) { return 0; } /* the position follows the clock: there is nothing to pump */
void *grab_frame(void *scan0) { return copy_frame(&ds, scan0); }
int get_length(double *time) { *time = length(&ds); return 0; }
int get_pos(double *pos) { *pos = position(&ds); return 0; }
int set_manual_pos(double time) { seek(&ds, time); return 0; }
int play_content(double pos) { play(&ds, pos); return 0; }
int pause_content(void) { pause_at_position(&ds); return 0; }
int stop_content(void) { stop(&ds); return 0; }
