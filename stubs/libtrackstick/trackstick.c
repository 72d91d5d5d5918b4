/* Stand-in for the Trackstick GPS logger's native library (libtrackstick.dll), which can't be had here.
 * It exports the eight functions that Trackstick.vb calls. The logger is a folder named by the environment
 * variable TRACKSTICK_DIR: plugged in when the folder exists. Its plain text files, each optional:
 *   serial    the serial number (default TS000001)
 *   name      the name, at most 20 characters
 *   battery   battery level 0 to 9 (default 9)
 *   charging  1 when charging (default 0)
 *   delay     milliseconds that each chunk of a download takes (default 50)
 *   points    the stored points, one a line: YYYY-MM-DD HH:MM:SS latitude longitude speed altitude
 * Raw data: int32 point count, then 33 bytes a point (double time as OLE date, double latitude,
 * double longitude, float speed, float altitude, byte fix). Decoded: 60 bytes a point (the five values
 * as doubles, int32 fix, 16 bytes zero). */
#define _DEFAULT_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <sys/stat.h>

#define RAW_POINT 33
#define DECODED_POINT 60
#define CHUNK 64
#define POINTS_TOTAL 20000

typedef void (*DataReceive)(void *data, int count, int *cancelled);

static const char *logger_dir(void)
{
    const char *dir = getenv("TRACKSTICK_DIR");
    struct stat st;
    return dir && stat(dir, &st) == 0 && S_ISDIR(st.st_mode) ? dir : NULL;
}

static FILE *open_file(const char *name, const char *mode)
{
    char path[4096];
    if (!logger_dir())
        return NULL;
    snprintf(path, sizeof path, "%s/%s", logger_dir(), name);
    return fopen(path, mode);
}

static void read_text(const char *name, char *buf, int len, const char *fallback)
{
    FILE *f = open_file(name, "r");
    snprintf(buf, len, "%s", fallback);
    if (f) {
        if (!fgets(buf, len, f))
            buf[0] = 0;
        buf[strcspn(buf, "\r\n")] = 0;
        fclose(f);
    }
}

static int read_int(const char *name, int fallback)
{
    char buf[32];
    read_text(name, buf, sizeof buf, "");
    return buf[0] ? atoi(buf) : fallback;
}

static int plugged(const char *serial)
{
    char own[256];
    read_text("serial", own, sizeof own, "TS000001");
    return logger_dir() && serial && strcmp(serial, own) == 0;
}

/* The stored points as raw data; returns its length, or -1 without a logger. */
static int raw_data(unsigned char **raw)
{
    FILE *f = open_file("points", "r");
    char line[512];
    int count = 0, size = 4;
    *raw = malloc(size);
    while (f && fgets(line, sizeof line, f)) {
        struct tm tm = {0};
        double time, lat, lon;
        float speed, alt;
        unsigned char *p;
        if (sscanf(line, "%d-%d-%d %d:%d:%d %lf %lf %f %f", &tm.tm_year, &tm.tm_mon, &tm.tm_mday,
                   &tm.tm_hour, &tm.tm_min, &tm.tm_sec, &lat, &lon, &speed, &alt) != 10)
            continue;
        tm.tm_year -= 1900;
        tm.tm_mon -= 1;
        time = timegm(&tm) / 86400.0 + 25569.0;
        *raw = realloc(*raw, size + RAW_POINT);
        p = *raw + size;
        memcpy(p, &time, 8);
        memcpy(p + 8, &lat, 8);
        memcpy(p + 16, &lon, 8);
        memcpy(p + 24, &speed, 4);
        memcpy(p + 28, &alt, 4);
        p[32] = 1;
        size += RAW_POINT;
        count++;
    }
    if (f)
        fclose(f);
    memcpy(*raw, &count, 4);
    return logger_dir() ? size : -1;
}

int TrackStick_GetDevicesCount(int *count)
{
    *count = logger_dir() ? 1 : 0;
    return 1;
}

int TrackStick_GetDevicesInfo(int index, char *description, int descriptionLen, char *serial, int serialLen)
{
    if (!logger_dir() || index != 0)
        return 0;
    snprintf(description, descriptionLen, "Trackstick Mini");
    read_text("serial", serial, serialLen, "TS000001");
    return 1;
}

int TrackStick_GetDevicesInfoEx(const char *serial, int *firmMaj, int *firmMin, int *ptsTotal, int *ptsUsed,
                                int *batteryLevel, int *isCharging)
{
    unsigned char *raw;
    if (!plugged(serial))
        return 0;
    raw_data(&raw);
    memcpy(ptsUsed, raw, 4);
    free(raw);
    *firmMaj = 1;
    *firmMin = 0;
    *ptsTotal = POINTS_TOTAL;
    *batteryLevel = read_int("battery", 9);
    *isCharging = read_int("charging", 0);
    return 1;
}

int TrackStick_ReadRawData(const char *serial, int *readed, DataReceive callback)
{
    unsigned char *raw;
    int size, delay = read_int("delay", 50), cancelled = 0;
    if (!plugged(serial))
        return 0;
    size = raw_data(&raw);
    *readed = 0;
    while (*readed < size && !cancelled) {
        int len = size - *readed < CHUNK ? size - *readed : CHUNK;
        usleep(delay * 1000);
        callback(raw + *readed, len, &cancelled);
        *readed += len;
    }
    free(raw);
    return 1;
}

int TrackStick_DecodePoints(const unsigned char *raw, int bufLen, unsigned char *out, int *storedPoints)
{
    int count, i;
    if (bufLen < 4)
        return 0;
    memcpy(&count, raw, 4);
    if (count < 0 || (long)bufLen < 4 + (long)count * RAW_POINT)
        return 0;
    *storedPoints = count;
    for (i = 0; out && i < count; i++) {
        const unsigned char *p = raw + 4 + i * RAW_POINT;
        unsigned char *q = out + i * DECODED_POINT;
        float speed, alt;
        double value;
        int fix = p[32];
        memcpy(q, p, 24);
        memcpy(&speed, p + 24, 4);
        memcpy(&alt, p + 28, 4);
        value = speed;
        memcpy(q + 24, &value, 8);
        value = alt;
        memcpy(q + 32, &value, 8);
        memcpy(q + 40, &fix, 4);
        memset(q + 44, 0, DECODED_POINT - 44);
    }
    return 1;
}

int TrackStick_EraseDeviceData(const char *serial)
{
    FILE *f;
    if (!plugged(serial) || !(f = open_file("points", "w")))
        return 0;
    fclose(f);
    return 1;
}

int TrackStick_GetName(const char *serial, char *name, int nameLen)
{
    char own[21];
    if (!plugged(serial))
        return 0;
    read_text("name", own, sizeof own, "");
    snprintf(name, nameLen, "%s", own);
    return 1;
}

int TrackStick_SetName(const char *serial, const char *name)
{
    FILE *f;
    if (!plugged(serial) || strlen(name) > 20 || !(f = open_file("name", "w")))
        return 0;
    fprintf(f, "%s\n", name);
    fclose(f);
    return 1;
}
