/* Stand-in for the Windows desktop (user32.dll, winmm.dll, kernel32.dll), for running
 * WallpaperGadget under Mono: the four functions that src/Wallpaper.vb calls, and no shell or
 * media device behind them. It keeps the wallpaper and the open MCI devices and reports each
 * change on standard error. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define SPI_SETDESKWALLPAPER 20
#define SPIF_UPDATEINIFILE 1
#define SPIF_SENDWININICHANGE 2
#define PROGRAM_MANAGER 0x10010 /* handle of the desktop's one top-level window */
#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_OUT_OF_MEMORY 264
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_DUPLICATE_ALIAS 289
#define MAX_DEVICES 8

/* The wallpaper's path goes into the profile named by DESKTOP_PROFILE, else ./desktop.profile. */
int SystemParametersInfo(int action, int param, const char *value, int winini)
{
    if (action != SPI_SETDESKWALLPAPER) return 0;
    if (winini & SPIF_UPDATEINIFILE) {
        const char *name = getenv("DESKTOP_PROFILE");
        FILE *profile = fopen(name ? name : "desktop.profile", "w");
        if (!profile) return 0;
        fprintf(profile, "Wallpaper=%s\n", value);
        fclose(profile);
    }
    if (winini & SPIF_SENDWININICHANGE) fprintf(stderr, "desktop: wallpaper is now %s\n", value);
    return 1;
}

long FindWindowA(const char *className, const char *windowName)
{
    return windowName && strcmp(windowName, "Program Manager") == 0 ? PROGRAM_MANAGER : 0;
}

/* There are no short names here: the long one is the short one. */
int GetShortPathNameA(const char *longPath, char *shortPath, int size)
{
    int length = strlen(longPath);
    if (access(longPath, F_OK) != 0) return 0;
    if (length >= size) return length + 1;
    strcpy(shortPath, longPath);
    return length;
}

static struct device {
    char alias[64], file[256], mode[16];
    long parent, position;
    int x, y, width, height;
} devices[MAX_DEVICES];

static struct device *find(const char *alias)
{
    for (int i = 0; i < MAX_DEVICES; i++)
        if (alias && devices[i].alias[0] && strcasecmp(devices[i].alias, alias) == 0) return &devices[i];
    return NULL;
}

/* Value of the word after the keyword, or NULL. */
static const char *after(char **words, int count, const char *keyword)
{
    for (int i = 0; i < count - 1; i++)
        if (strcasecmp(words[i], keyword) == 0) return words[i + 1];
    return NULL;
}

int mciSendStringA(const char *command, char *answer, int answerLength, int callback)
{
    char text[1024], *words[32];
    int count = 0;
    snprintf(text, sizeof text, "%s", command);
    for (char *word = strtok(text, " "); word && count < 32; word = strtok(NULL, " ")) words[count++] = word;
    if (count < 2) return MCIERR_UNRECOGNIZED_COMMAND;
    if (strcasecmp(words[0], "open") == 0) {
        const char *alias = after(words, count, "alias"), *type = after(words, count, "type");
        const char *parent = after(words, count, "parent");
        struct device *device = devices;
        if (!alias) alias = words[1];
        if (access(words[1], F_OK) != 0) return MCIERR_FILE_NOT_FOUND;
        if (find(alias)) return MCIERR_DUPLICATE_ALIAS;
        while (device < devices + MAX_DEVICES && device->alias[0]) device++;
        if (device == devices + MAX_DEVICES) return MCIERR_OUT_OF_MEMORY;
        memset(device, 0, sizeof *device);
        snprintf(device->alias, sizeof device->alias, "%s", alias);
        snprintf(device->file, sizeof device->file, "%s", words[1]);
        strcpy(device->mode, "stopped");
        device->parent = parent ? atol(parent) : 0;
        fprintf(stderr, "mci: %s opened %s as %s in window %ld\n", device->alias, device->file,
                type ? type : "?", device->parent);
        return 0;
    }
    struct device *device = find(words[1]);
    if (!device) return MCIERR_INVALID_DEVICE_NAME;
    if (strcasecmp(words[0], "put") == 0 && count >= 8 && strcasecmp(words[2], "window") == 0) {
        device->x = atoi(words[4]), device->y = atoi(words[5]);
        device->width = atoi(words[6]), device->height = atoi(words[7]);
        fprintf(stderr, "mci: %s window at %d %d %d %d\n", device->alias, device->x, device->y,
                device->width, device->height);
    } else if (strcasecmp(words[0], "seek") == 0 && count >= 4) {
        device->position = atol(words[3]);
        fprintf(stderr, "mci: %s at position %ld\n", device->alias, device->position);
    } else if (strcasecmp(words[0], "play") == 0) {
        strcpy(device->mode, count > 2 && strcasecmp(words[2], "repeat") == 0 ? "playing repeat" : "playing");
        fprintf(stderr, "mci: %s %s from %ld\n", device->alias, device->mode, device->position);
    } else if (strcasecmp(words[0], "close") == 0) {
        fprintf(stderr, "mci: %s closed %s\n", device->alias, device->file);
        device->alias[0] = 0;
    } else {
        return MCIERR_UNRECOGNIZED_COMMAND;
    }
    return 0;
}
