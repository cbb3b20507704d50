/*
 * Stand-in for HidDfu.dll, the library that upgrades and backs up the firmware of a device over
 * USB HID (device firmware upgrade). It simulates one healthy device in memory:
 *   VID 0x0A02, usage 0x0001, usage page 0xFF00; PID 0xFFFE in DFU mode, 0x1001 while its
 *   firmware runs (APP mode). A reset switches DFU to APP and leaves the handle open but stale.
 *   HIDDFU_SIM_MODE=dfu|app (default dfu) puts the device in that mode; read at each connect and
 *   applied when its value changes (the first time included), as when a user re-plugs the device.
 *   HIDDFU_SIM_OP_MS (default 1500): how long a backup or upgrade runs.
 * Backup writes the firmware image to the file it is handed as lines "@AAAA VVVV" (hex word
 * address and value); upgrade reads such a file back into the image. Thread-safe.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <pthread.h>
#include <time.h>
#include <sys/stat.h>

#define VID 0x0A02
#define PID_DFU 0xFFFE
#define PID_APP 0x1001
#define USAGE 0x0001
#define USAGE_PAGE 0xFF00
#define IMAGE_WORDS 64

enum { OP_NONE, OP_BACKUP, OP_UPGRADE };

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static uint16_t image[IMAGE_WORDS];
static int imageSet, connected, stale, appMode, led0;
static char lastModeSetting[16] = "";
static int opKind = OP_NONE, opResult;
static long opStart, opMs;
static char opFile[4096];
static char lastError[4400] = "No error";

#define ENTER pthread_mutex_lock(&mu); finishOp()
#define LEAVE(code, ...) do { int32_t rc_ = (code); if (rc_) snprintf(lastError, sizeof lastError, __VA_ARGS__); \
    pthread_mutex_unlock(&mu); return rc_; } while (0)

static long nowMs(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000L + ts.tv_nsec / 1000000L;
}

static void mapPath(char *dst, const char *src)
{
    snprintf(dst, 4096, "%s", src);
    for (; *dst; dst++)
        if (*dst == '\\') *dst = '/';
}

static int32_t doBackup(const char *path)
{
    struct stat st;
    FILE *f;
    int i;
    if (stat(path, &st) == 0 && (st.st_mode & 0222) == 0) {
        snprintf(lastError, sizeof lastError, "Backup file is read-only: %s", path);
        return -3;
    }
    if (!(f = fopen(path, "w"))) {
        snprintf(lastError, sizeof lastError, "Cannot create backup file: %s", path);
        return -3;
    }
    for (i = 0; i < IMAGE_WORDS; i++)
        fprintf(f, "@%04X %04X\n", i, image[i]);
    return fclose(f) ? -3 : 0;
}

static int32_t doUpgrade(const char *path)
{
    uint16_t next[IMAGE_WORDS];
    unsigned addr, val;
    char line[256];
    FILE *f = fopen(path, "r");
    if (!f) {
        snprintf(lastError, sizeof lastError, "Cannot open upgrade file: %s", path);
        return -3;
    }
    memset(next, 0xFF, sizeof next);
    while (fgets(line, sizeof line, f)) {
        if (line[strspn(line, " \t\r\n")] == '\0') continue;
        if (sscanf(line, " @%x %x", &addr, &val) != 2 || addr >= IMAGE_WORDS || val > 0xFFFF) {
            fclose(f);
            snprintf(lastError, sizeof lastError, "Bad line in upgrade file %s: %s", path, line);
            return -3;
        }
        next[addr] = (uint16_t)val;
    }
    fclose(f);
    memcpy(image, next, sizeof image);
    return 0;
}

/* Ends the running operation once its time is up. */
static void finishOp(void)
{
    int i;
    if (!imageSet) {
        for (i = 0; i < IMAGE_WORDS; i++) image[i] = (uint16_t)(0x1000 + i);
        imageSet = 1;
    }
    if (opKind == OP_NONE || nowMs() - opStart < opMs) return;
    opResult = opKind == OP_BACKUP ? doBackup(opFile) : doUpgrade(opFile);
    opKind = OP_NONE;
}

static int32_t startOp(int kind, const char *file)
{
    const char *ms = getenv("HIDDFU_SIM_OP_MS");
    if (!connected) return -1;
    if (opKind != OP_NONE) return -14;
    if (stale) return -1;
    if (!file || !*file) return -11;
    mapPath(opFile, file);
    opMs = ms ? atol(ms) : 1500;
    opStart = nowMs();
    opKind = kind;
    return 0;
}

int32_t hidDfuGetVersion(uint16_t *major, uint16_t *minor, uint16_t *release, uint16_t *build)
{
    *major = 1; *minor = 0; *release = 0; *build = 1;
    return 0;
}

int32_t hidDfuConnect(uint16_t vid, uint16_t pid, uint16_t usage, uint16_t usagePage)
{
    const char *mode = getenv("HIDDFU_SIM_MODE");
    ENTER;
    if (!mode) mode = "dfu";
    if (!connected && strncmp(mode, lastModeSetting, sizeof lastModeSetting - 1)) {
        snprintf(lastModeSetting, sizeof lastModeSetting, "%s", mode);
        appMode = strcasecmp(mode, "app") == 0;
    }
    if (connected) LEAVE(-2, "Already connected");
    if (vid != VID || pid != (appMode ? PID_APP : PID_DFU) || (usage && usage != USAGE) ||
        (usagePage && usagePage != USAGE_PAGE))
        LEAVE(-2, "No device found with VID 0x%04X PID 0x%04X usage 0x%04X usage page 0x%04X",
              vid, pid, usage, usagePage);
    connected = 1;
    LEAVE(0, "No error");
}

int32_t hidDfuDisconnect(void)
{
    ENTER;
    if (opKind != OP_NONE) LEAVE(-14, "Operation in progress");
    connected = stale = 0;
    LEAVE(0, "No error");
}

int32_t hidDfuResetDevice(void)
{
    ENTER;
    if (!connected) LEAVE(-1, "Not connected");
    if (opKind != OP_NONE) LEAVE(-14, "Operation in progress");
    if (stale) LEAVE(-1, "Device has been reset, reconnect");
    appMode = 1;
    stale = 1;
    LEAVE(0, "No error");
}

int32_t hidDfuBackup(const char *file)
{
    int32_t rc;
    ENTER;
    rc = startOp(OP_BACKUP, file);
    LEAVE(rc, rc == -14 ? "Operation in progress" : rc == -11 ? "Invalid file name" : "Device not connected or reset");
}

int32_t hidDfuUpgrade(const char *file)
{
    int32_t rc;
    ENTER;
    rc = startOp(OP_UPGRADE, file);
    LEAVE(rc, rc == -14 ? "Operation in progress" : rc == -11 ? "Invalid file name" : "Device not connected or reset");
}

uint8_t hidDfuGetProgress(void)
{
    uint8_t progress = 100;
    ENTER;
    if (opKind != OP_NONE) {
        progress = (uint8_t)((nowMs() - opStart) * 100 / (opMs ? opMs : 1));
        if (progress > 99) progress = 99;
    }
    pthread_mutex_unlock(&mu);
    return progress;
}

int32_t hidDfuGetResult(void)
{
    int32_t rc;
    ENTER;
    rc = opResult;
    pthread_mutex_unlock(&mu);
    return rc;
}

int32_t hidDfuSendCommand(const uint8_t *data, int32_t len)
{
    ENTER;
    if (!connected || stale) LEAVE(-1, "Device not connected");
    if (!data || len < 1) LEAVE(-11, "Invalid command");
    if (len >= 3 && data[1] == 0 && (data[2] == 1 || data[2] == 2)) led0 = data[2] == 1;
    LEAVE(0, "No error");
}

const char *hidDfuGetLastError(void)
{
    return lastError;
}
