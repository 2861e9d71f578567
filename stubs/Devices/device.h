/* Shared by the device stand-ins: readings come from the text file named by the variable
 * AWC_DEVICE_FILE, one "key=value" line each, read afresh at every call. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static int reading(const char *key, char *value, size_t size)
{
    const char *name = getenv("AWC_DEVICE_FILE");
    char line[512];
    size_t len = strlen(key);
    int found = 0;
    FILE *f = name ? fopen(name, "r") : NULL;
    if (!f) return 0;
    while (!found && fgets(line, sizeof line, f)) {
        if (strncmp(line, key, len) == 0 && line[len] == '=') {
            line[strcspn(line, "\r\n")] = 0;
            snprintf(value, size, "%s", line + len + 1);
            found = 1;
        }
    }
    fclose(f);
    return found;
}

/* A number read from the file, or 0 when the device has no such reading. */
static double number(const char *key)
{
    char value[128];
    return reading(key, value, sizeof value) ? atof(value) : 0;
}

/* When the readings file last changed (0 when there is none). */
static inline double changed(void)
{
    struct stat st;
    const char *name = getenv("AWC_DEVICE_FILE");
    if (!name || stat(name, &st) != 0) return 0;
    return st.st_mtim.tv_sec + st.st_mtim.tv_nsec / 1e9;
}
