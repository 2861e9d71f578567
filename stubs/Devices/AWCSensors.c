/* Stand-in for the Trimble handheld's AWCSensors.dll (Mono loads libAWCSensors.so for it): the
 * compass, accelerometer, proximity and light readings come from the readings file (device.h);
 * sample periods and perspective keep what they were set to; WaitForEvent answers when the file
 * changes, or when CancelWait is called, within the timeout. */
#include <stdint.h>
#include <unistd.h>
#include "device.h"

enum { event_failed, event_canceled, event_timeout, event_ok };

typedef struct {
    volatile int canceled;
    uint32_t period;
    int perspective;
} sensor;

typedef struct { double nHeading, uHeading; int32_t uRawX, uRawY, uRawZ; } COMPASS_DATA;
typedef struct { float pitch, roll; } ACCEL_PITCH_AND_ROLL;

static sensor *open_sensor(void)
{
    sensor *s = calloc(1, sizeof *s);
    s->period = 100;
    return s;
}

static int close_sensor(sensor *s)
{
    free(s);
    return 1;
}

static int wait_for_event(sensor *s, uint32_t timeout)
{
    double since = changed();
    uint32_t waited = 0;
    s->canceled = 0;
    for (;;) {
        if (s->canceled) return event_canceled;
        if (changed() != since) return event_ok;
        if (waited >= timeout) return event_timeout;
        usleep(10000);
        waited += 10;
    }
}

static int cancel_wait(sensor *s)
{
    s->canceled = 1;
    return 1;
}

/* compass=<heading>,<unfiltered heading>,<raw x>,<raw y>,<raw z> */
sensor *CompassInit(void) { return open_sensor(); }
int CompassDeinit(sensor *s) { return close_sensor(s); }
int CompassGetData(sensor *s, COMPASS_DATA *data)
{
    char value[128];
    memset(data, 0, sizeof *data);
    if (!reading("compass", value, sizeof value)) return 0;
    sscanf(value, "%lf,%lf,%d,%d,%d", &data->nHeading, &data->uHeading, &data->uRawX, &data->uRawY, &data->uRawZ);
    return 1;
}
int CompassGetHeading(sensor *s, double *heading)
{
    COMPASS_DATA data;
    int ok = CompassGetData(s, &data);
    *heading = data.nHeading;
    return ok;
}
int CompassSetSamplePeriod(sensor *s, uint32_t ms) { s->period = ms; return 1; }
int CompassGetSamplePeriod(sensor *s, uint32_t *ms) { *ms = s->period; return 1; }
int CompassWaitForEvent(sensor *s, uint32_t timeout) { return wait_for_event(s, timeout); }
int CompassCancelWait(sensor *s) { return cancel_wait(s); }
int CompassSetPerspective(sensor *s, int perspective) { s->perspective = perspective; return 1; }
/* No dialog to show off the device: calibration is reported done. */
int CompassShowCalibDlg(void *parent) { return 1; }

/* accel=<x>,<y>,<z>; pitchroll=<pitch>,<roll>; orientation=<n> */
sensor *AccelerometerInit(void) { return open_sensor(); }
int AccelerometerDeinit(sensor *s) { return close_sensor(s); }
int AccelerometerGetVector(sensor *s, int32_t *x, int32_t *y, int32_t *z)
{
    char value[128];
    if (!reading("accel", value, sizeof value)) return 0;
    return sscanf(value, "%d,%d,%d", x, y, z) == 3;
}
int AccelerometerGetPitchAndRoll(sensor *s, ACCEL_PITCH_AND_ROLL *calc)
{
    char value[128];
    if (!reading("pitchroll", value, sizeof value)) return 0;
    return sscanf(value, "%f,%f", &calc->pitch, &calc->roll) == 2;
}
int32_t AccelerometerGetOrientation(sensor *s) { return number("orientation"); }
int AccelerometerSetSamplePeriod(sensor *s, uint32_t ms) { s->period = ms; return 1; }
int AccelerometerGetSamplePeriod(sensor *s, uint32_t *ms) { *ms = s->period; return 1; }
int AccelerometerWaitForEvent(sensor *s, uint32_t timeout) { return wait_for_event(s, timeout); }
int AccelerometerCancelWait(sensor *s) { return cancel_wait(s); }
int AccelerometerSetPerspective(sensor *s, int perspective) { s->perspective = perspective; return 1; }

/* proximity=<n>; light=<n> */
sensor *ProximityInit(void) { return open_sensor(); }
int ProximityDeinit(sensor *s) { return close_sensor(s); }
/* One reading, read once: 0 and FALSE when the device has none. */
static int level(const char *key, int *value)
{
    char v[64];
    int found = reading(key, v, sizeof v);
    *value = found ? atoi(v) : 0;
    return found;
}

int GetProximity(sensor *s, int *value) { return level("proximity", value); }
int ProximityWaitForEvent(sensor *s, uint32_t timeout) { return wait_for_event(s, timeout); }
int ProximityCancelWait(sensor *s) { return cancel_wait(s); }

sensor *PhotometerInit(void) { return open_sensor(); }
int PhotometerDeinit(sensor *s) { return close_sensor(s); }
int GetPhotometer(sensor *s, int *value) { return level("light", value); }
int PhotometerWaitForEvent(sensor *s, uint32_t timeout) { return wait_for_event(s, timeout); }
int PhotometerCancelWait(sensor *s) { return cancel_wait(s); }
