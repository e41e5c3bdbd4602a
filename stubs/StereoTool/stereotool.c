/*
 * Stand-in for the Stereo Tool native processor (libStereoTool): a plain C library exporting
 * the stereoTool_* functions that 004_StereoToolWrapper/src/StereoToolWrapper/API.cs binds.
 * It passes audio through unchanged, keeps the parameters set with stereoTool_SetStsValue,
 * saves and loads presets as text files of "index subindex value" lines, reports a fixed
 * latency and measures its own CPU use (parameter 10665). It stands for a licensed product:
 * stereoTool_CheckLicenseValid always answers false, whatever key is given.
 * C bool results and arguments are ints, as .NET marshals bool by default (4 bytes).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <pthread.h>

#define ST_SOFTWARE_VERSION 1000
#define ST_API_VERSION 1
#define ST_LATENCY_MS 50
#define ST_PARAM_BYPASS 237
#define ST_PARAM_CPU 10665

typedef struct st_param {
    int index;
    int subindex;
    char *value;
    struct st_param *next;
} st_param;

typedef struct {
    pthread_mutex_t lock;
    st_param *params;
    char *rds_ps;
    char *rds_rt;
    int rds_rt_on, rds_tp, rds_ta;
    double cpu_seconds;
    double audio_seconds;
} st_context;

static st_param *find_param(st_context *st, int index, int subindex)
{
    st_param *p;
    for (p = st->params; p; p = p->next)
        if (p->index == index && p->subindex == subindex)
            return p;
    return NULL;
}

static void set_param(st_context *st, int index, int subindex, const char *value)
{
    st_param *p = find_param(st, index, subindex);
    char *copy = strdup(value ? value : "");
    if (!p) {
        p = calloc(1, sizeof(*p));
        p->index = index;
        p->subindex = subindex;
        p->next = st->params;
        st->params = p;
    } else {
        free(p->value);
    }
    p->value = copy;
}

static void clear_params(st_context *st)
{
    while (st->params) {
        st_param *next = st->params->next;
        free(st->params->value);
        free(st->params);
        st->params = next;
    }
}

static void set_defaults(st_context *st)
{
    clear_params(st);
    set_param(st, ST_PARAM_BYPASS, 0, "0");
}

static void replace_text(char **dst, const char *text)
{
    free(*dst);
    *dst = strdup(text ? text : "");
}

static double thread_seconds(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_THREAD_CPUTIME_ID, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

void *stereoTool_Create(const char *key)
{
    st_context *st = calloc(1, sizeof(*st));
    (void)key;
    pthread_mutex_init(&st->lock, NULL);
    set_defaults(st);
    return st;
}

int stereoTool_Delete(void *context)
{
    st_context *st = context;
    if (!st)
        return 0;
    clear_params(st);
    pthread_mutex_destroy(&st->lock);
    free(st->rds_ps);
    free(st->rds_rt);
    free(st);
    return 1;
}

int stereoTool_GetSoftwareVersion(void)
{
    return ST_SOFTWARE_VERSION;
}

int stereoTool_GetApiVersion(void)
{
    return ST_API_VERSION;
}

int stereoTool_CheckLicenseValid(void *context)
{
    (void)context;
    return 0;
}

int stereoTool_GetNofOutputs(void *context)
{
    (void)context;
    return 1;
}

int stereoTool_SavePreset(void *context, const char *preset, int loadtype)
{
    st_context *st = context;
    st_param *p;
    FILE *f;
    (void)loadtype;
    if (!st || !preset || !(f = fopen(preset, "w")))
        return 0;
    fprintf(f, "[Stereo Tool stand-in preset]\n");
    pthread_mutex_lock(&st->lock);
    for (p = st->params; p; p = p->next)
        if (p->index != ST_PARAM_CPU)
            fprintf(f, "%d %d %s\n", p->index, p->subindex, p->value);
    pthread_mutex_unlock(&st->lock);
    return fclose(f) == 0;
}

int stereoTool_LoadPreset(void *context, const char *preset, int loadtype)
{
    st_context *st = context;
    char line[4096];
    FILE *f;
    (void)loadtype;
    if (!st || !preset || !(f = fopen(preset, "r")))
        return 0;
    if (!fgets(line, sizeof(line), f) || strncmp(line, "[Stereo Tool stand-in preset]", 29) != 0) {
        fclose(f);
        return 0;
    }
    pthread_mutex_lock(&st->lock);
    while (fgets(line, sizeof(line), f)) {
        int index, subindex, pos = 0;
        line[strcspn(line, "\r\n")] = 0;
        if (sscanf(line, "%d %d %n", &index, &subindex, &pos) >= 2 && pos > 0)
            set_param(st, index, subindex, line + pos);
    }
    pthread_mutex_unlock(&st->lock);
    fclose(f);
    return 1;
}

void stereoTool_Reset(void *context, int loadtype)
{
    st_context *st = context;
    (void)loadtype;
    if (!st)
        return;
    pthread_mutex_lock(&st->lock);
    set_defaults(st);
    pthread_mutex_unlock(&st->lock);
}

int stereoTool_SetRdsPs(void *context, const char *text, int now)
{
    st_context *st = context;
    (void)now;
    if (!st)
        return 0;
    replace_text(&st->rds_ps, text);
    return 1;
}

int stereoTool_SetRdsRt(void *context, int on, const char *texts, int now)
{
    st_context *st = context;
    (void)now;
    if (!st)
        return 0;
    st->rds_rt_on = on;
    replace_text(&st->rds_rt, texts);
    return 1;
}

int stereoTool_SetRdsTa(void *context, int tp, int ta)
{
    st_context *st = context;
    if (!st)
        return 0;
    st->rds_tp = tp;
    st->rds_ta = ta;
    return 1;
}

int stereoTool_SetStsValue(void *context, int index, int subindex, const char *value)
{
    st_context *st = context;
    if (!st || !value)
        return 0;
    pthread_mutex_lock(&st->lock);
    set_param(st, index, subindex, value);
    pthread_mutex_unlock(&st->lock);
    return 1;
}

int stereoTool_GetStsValue(void *context, int index, int subindex, const char **value)
{
    st_context *st = context;
    st_param *p;
    *value = NULL;
    if (!st)
        return 0;
    pthread_mutex_lock(&st->lock);
    if (index == ST_PARAM_CPU && subindex == 0) {
        char text[32];
        double usage = st->audio_seconds > 0 ? 100.0 * st->cpu_seconds / st->audio_seconds : 0;
        snprintf(text, sizeof(text), "%.1f", usage);
        set_param(st, index, subindex, text);
    }
    p = find_param(st, index, subindex);
    if (p)
        *value = p->value;
    pthread_mutex_unlock(&st->lock);
    return p != NULL;
}

int stereoTool_GetLatency2(void *context, int sampleRate, int feedSilence)
{
    (void)context;
    (void)feedSilence;
    return (int)((long)sampleRate * ST_LATENCY_MS / 1000);
}

/* Audio passes through unchanged, bypassed or not; only the time spent is counted. */
void stereoTool_Process(void *context, float *buf, int nSamples, int nChannels, int nSampleRate)
{
    st_context *st = context;
    double start = thread_seconds();
    (void)buf;
    (void)nChannels;
    if (!st || nSamples <= 0 || nSampleRate <= 0)
        return;
    st->audio_seconds += (double)nSamples / nSampleRate;
    st->cpu_seconds += thread_seconds() - start;
}

/* The stand-in ships no built-in presets. */
int stereoTool_GetBuiltInPresetName(void *context, int pos, int *level, int *is_preset, char *name)
{
    (void)context;
    (void)pos;
    *level = 0;
    *is_preset = 0;
    if (name)
        name[0] = 0;
    return 0;
}

int stereoTool_SetBuiltInPreset(void *context, int pos)
{
    (void)context;
    (void)pos;
    return 0;
}
