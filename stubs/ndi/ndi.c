/*
 * Stand-in for the NDI runtime library (Processing.NDI.Lib.*.dll), which no package registry
 * serves. It holds only the functions that NdiMonSpace calls: NDIlib_initialize and the finder.
 * Its "network" is a text file named by the environment variable NDI_STUB_SOURCES, one NDI source
 * name a line, UTF-8; with no such file no source is found. Built with gcc under the name that the
 * program's DllImport asks for, e.g. Processing.NDI.Lib.x64.dll in a 64-bit process.
 */
#include <stdbool.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef struct {
    bool show_local_sources;
    const char *p_groups;
    const char *p_extra_ips;
} NDIlib_find_create_t;

typedef struct {
    const char *p_ndi_name;
    const char *p_ip_address;
} NDIlib_source_t;

typedef struct {
    char *names;   /* the names handed out last, one after another, each ending in '\n' */
    char *storage; /* the same names as C strings, which sources point into */
    NDIlib_source_t *sources;
    uint32_t count;
} finder_t;

bool NDIlib_initialize(void) { return true; }

/* Reads the whole file, keeping only its non-empty lines, each ending in '\n'. */
static char *read_names(void)
{
    char *names = calloc(1, 1);
    size_t used = 0;
    const char *path = getenv("NDI_STUB_SOURCES");
    FILE *file = path ? fopen(path, "rb") : NULL;
    if (!file) return names;
    char line[4096];
    while (fgets(line, sizeof line, file)) {
        line[strcspn(line, "\r\n")] = '\0';
        if (!line[0]) continue;
        size_t len = strlen(line);
        names = realloc(names, used + len + 2);
        memcpy(names + used, line, len);
        used += len;
        names[used++] = '\n';
        names[used] = '\0';
    }
    fclose(file);
    return names;
}

static double now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000.0 + ts.tv_nsec / 1e6;
}

void *NDIlib_find_create_v2(const NDIlib_find_create_t *p_create_settings)
{
    (void)p_create_settings;
    finder_t *finder = calloc(1, sizeof *finder);
    finder->names = calloc(1, 1);
    return finder;
}

/* True as soon as the file's list differs from the one handed out last, false after the timeout. */
bool NDIlib_find_wait_for_sources(void *p_instance, uint32_t timeout_in_ms)
{
    finder_t *finder = p_instance;
    double end = now_ms() + timeout_in_ms;
    for (;;) {
        char *names = read_names();
        bool changed = strcmp(names, finder->names) != 0;
        free(names);
        if (changed) return true;
        if (now_ms() >= end) return false;
        struct timespec pause = {0, 20 * 1000000L};
        nanosleep(&pause, NULL);
    }
}

/* The array and its names stay valid until the next call or NDIlib_find_destroy. */
const NDIlib_source_t *NDIlib_find_get_current_sources(void *p_instance, uint32_t *p_no_sources)
{
    finder_t *finder = p_instance;
    free(finder->names);
    free(finder->storage);
    free(finder->sources);
    finder->names = read_names();
    finder->storage = strdup(finder->names);
    finder->count = 0;
    for (char *c = finder->names; *c; c++)
        if (*c == '\n') finder->count++;
    finder->sources = calloc(finder->count + 1, sizeof *finder->sources);
    char *name = finder->storage;
    for (uint32_t i = 0; i < finder->count; i++) {
        finder->sources[i].p_ndi_name = name;
        name = strchr(name, '\n');
        *name++ = '\0';
    }
    *p_no_sources = finder->count;
    return finder->sources;
}

void NDIlib_find_destroy(void *p_instance)
{
    finder_t *finder = p_instance;
    free(finder->names);
    free(finder->storage);
    free(finder->sources);
    free(finder);
}
