/*
 * Stand-in for TestE2.dll, the library that reads and writes the I2C EEPROM of a chip through
 * an SPI transport, one device at a time or broadcast to a multi-spi gang programmer. It
 * simulates healthy EEPROMs in memory, one per gang position 0-15 (position -1 is a single
 * device, i.e. position 0), kept across close/open. Settings, read at each call:
 *   TE2_SIM_FITTED (hex, default 0x0003): the gang positions where a device is fitted.
 *   TE2_SIM_KBITS (default 8): EEPROM size in kbit (kbits x 64 16-bit words, all 0xFFFF at
 *     first; a change of size gives new blank EEPROMs).
 *   TE2_SIM_CHIP=BlueCore|UniFi|uEnergy (default BlueCore): the chip family; only BlueCore
 *     takes the BlueCore header.
 *   TE2_SIM_UNLOCK_KEY (default 0123456789abcdef): the key that opens an SPI-locked chip.
 * I2C wiring: SDA/SCL on PIOs 7/6 (the default, 255) or 4/3 reach the EEPROM.
 * Files are read and written as lines "@AAAA VVVV" (hex word address, hex 16-bit value); blank
 * lines and lines starting with '#' are skipped. Operations run to the end before returning, so
 * a non-blocking call is never busy afterwards. Thread-safe.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <pthread.h>

#define POSITIONS 16
#define PORTS "USB SPI 0"
#define TRANS "SPITRANS=USB SPIPORT=0"

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static uint16_t *mem[POSITIONS];
static unsigned words;
static int isOpen, devPos;
static uint8_t sda = 255, scl = 255;
static int32_t lastResult;
static uint16_t detected, failed;
static char lastError[4400] = "No error";

#define ENTER pthread_mutex_lock(&mu)
#define LEAVE(code, ...) do { int32_t rc_ = (code); if (rc_) snprintf(lastError, sizeof lastError, __VA_ARGS__); \
    pthread_mutex_unlock(&mu); return rc_; } while (0)
#define DONE(code) do { int32_t rc_ = (code); pthread_mutex_unlock(&mu); return rc_; } while (0)

static const char *setting(const char *name, const char *def)
{
    const char *v = getenv(name);
    return v && *v ? v : def;
}

static uint16_t fitted(void)
{
    return (uint16_t)strtoul(setting("TE2_SIM_FITTED", "0x0003"), NULL, 16);
}

static unsigned kbits(void)
{
    return (unsigned)atoi(setting("TE2_SIM_KBITS", "8"));
}

/* Sizes the EEPROMs to the current setting. */
static void sizeMemory(void)
{
    unsigned n = kbits() * 64, i;
    if (n == words) return;
    for (i = 0; i < POSITIONS; i++) {
        free(mem[i]);
        mem[i] = malloc(n * sizeof(uint16_t));
        memset(mem[i], 0xFF, n * sizeof(uint16_t));
    }
    words = n;
}

/* 0 when the open device can be reached, else the error code (text in lastError). */
static int32_t checkDevice(int pos)
{
    int s = sda == 255 ? 7 : sda, c = scl == 255 ? 6 : scl;
    if (!isOpen) {
        snprintf(lastError, sizeof lastError, "No session open: call te2Open first");
        return -1;
    }
    if (!(fitted() >> pos & 1)) {
        snprintf(lastError, sizeof lastError, "No device found at position %d", pos);
        return -1;
    }
    if (!((s == 7 && c == 6) || (s == 4 && c == 3))) {
        snprintf(lastError, sizeof lastError, "EEPROM does not respond on SDA PIO %d, SCL PIO %d", s, c);
        return 10;
    }
    return 0;
}

/* Reads a file's words into addr/val (each words long); returns the count or -1. */
static int readFile(const char *file, unsigned *addr, uint16_t *val)
{
    char path[4096], line[256], *p;
    unsigned a, v;
    int n = 0;
    FILE *f;
    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    if (!(f = fopen(path, "r"))) {
        snprintf(lastError, sizeof lastError, "Cannot open file %s", path);
        return -1;
    }
    while (fgets(line, sizeof line, f)) {
        p = line + strspn(line, " \t");
        if (*p == '#' || *p == '\r' || *p == '\n' || !*p) continue;
        if (sscanf(p, "@%x %x", &a, &v) != 2 || a >= words || v > 0xFFFF || n >= (int)words) {
            snprintf(lastError, sizeof lastError, "Bad line in %s: %s", path, line);
            fclose(f);
            return -1;
        }
        addr[n] = a;
        val[n++] = (uint16_t)v;
    }
    fclose(f);
    return n;
}

enum { FILL, PROGRAM, VERIFY, DUMP };

/* Runs one operation on the device at pos; returns its code. */
static int32_t runOp(int op, int pos, uint16_t value, const char *file)
{
    unsigned *addr = NULL, i;
    uint16_t *val = NULL;
    int32_t rc = 0;
    int n = 0;
    char path[4096], *p;
    FILE *f;
    if (op == FILL) {
        for (i = 0; i < words; i++) mem[pos][i] = value;
        return 0;
    }
    if (op == DUMP) {
        snprintf(path, sizeof path, "%s", file ? file : "");
        for (p = path; *p; p++)
            if (*p == '\\') *p = '/';
        if (!(f = fopen(path, "w"))) {
            snprintf(lastError, sizeof lastError, "Cannot create file %s", path);
            return 4;
        }
        for (i = 0; i < words; i++) fprintf(f, "@%04X %04X\n", i, mem[pos][i]);
        return fclose(f) ? 4 : 0;
    }
    addr = malloc(words * sizeof *addr);
    val = malloc(words * sizeof *val);
    if ((n = readFile(file, addr, val)) < 0) rc = 4;
    for (i = 0; rc == 0 && i < (unsigned)n; i++) {
        if (op == PROGRAM) {
            mem[pos][addr[i]] = val[i];
        } else if (mem[pos][addr[i]] != val[i]) {
            snprintf(lastError, sizeof lastError, "Verify failed at 0x%04X: read 0x%04X, expected 0x%04X",
                     addr[i], mem[pos][addr[i]], val[i]);
            rc = 16;
        }
    }
    free(addr);
    free(val);
    return rc;
}

/* One operation on the open device: blocking returns its code, non-blocking leaves it to
 * te2GetResult. */
static int32_t single(int op, uint16_t value, const char *file, int32_t blocking)
{
    int32_t rc;
    ENTER;
    if ((rc = checkDevice(devPos))) DONE(rc);
    lastResult = runOp(op, devPos, value, file);
    DONE(blocking ? lastResult : 0);
}

/* One operation broadcast to the fitted positions of mask (0: all fitted ones). */
static int32_t broadcast(int op, uint16_t value, const char *file, uint16_t mask, int32_t blocking)
{
    int pos;
    int32_t rc;
    ENTER;
    if (!isOpen) LEAVE(-1, "No session open: call te2Open first");
    detected = fitted();
    if (!mask) mask = detected;
    failed = mask & ~detected;
    rc = 0;
    for (pos = 0; pos < POSITIONS && rc == 0; pos++)
        if (mask & detected & (1u << pos)) rc = runOp(op, pos, value, file);
    if (rc == 0 && failed) {
        snprintf(lastError, sizeof lastError, "Devices 0x%04X in the mask were not found", failed);
        rc = 18;
    }
    lastResult = rc;
    DONE(blocking ? rc : 0);
}

static int32_t checkKey(const char *key)
{
    int i;
    if (!key || strlen(key) != 16) return -1;
    for (i = 0; i < 16; i++)
        if (!isxdigit((unsigned char)key[i])) return -1;
    return strcasecmp(key, setting("TE2_SIM_UNLOCK_KEY", "0123456789abcdef")) ? -1 : 0;
}

int32_t te2GetVersion(char *buf)
{
    strcpy(buf, "TestE2 stand-in 1.0.0");
    return 0;
}

int32_t te2GetAvailableSpiPorts(uint16_t *maxLen, char *ports, char *trans, uint16_t *count)
{
    uint16_t need = sizeof TRANS;
    if (need > *maxLen) {
        *maxLen = need;
        snprintf(lastError, sizeof lastError, "Buffers too small");
        return -1;
    }
    strcpy(ports, PORTS);
    strcpy(trans, TRANS);
    *count = 1;
    return 0;
}

int32_t te2Open(int32_t spiIface, int32_t port, int16_t pos)
{
    ENTER;
    if (pos < -1 || pos >= POSITIONS) LEAVE(-1, "Bad device position %d", pos);
    sizeMemory();
    isOpen = 1;
    devPos = pos < 0 ? 0 : pos;
    sda = scl = 255;
    lastResult = 0;
    LEAVE(0, "No error");
}

int32_t te2OpenSpiUnlock(int32_t spiIface, int32_t port, int16_t pos, const char *key)
{
    if (checkKey(key)) {
        snprintf(lastError, sizeof lastError, "SPI unlock failed: key missing, malformed or wrong");
        return -1;
    }
    return te2Open(spiIface, port, pos);
}

int32_t te2OpenTrans(const char *trans)
{
    if (!trans || strcmp(trans, TRANS)) {
        snprintf(lastError, sizeof lastError, "Unknown SPI transport %s", trans ? trans : "(null)");
        return -1;
    }
    return te2Open(2, 0, 0);
}

int32_t te2OpenSpiUnlockTrans(const char *trans, const char *key)
{
    if (checkKey(key)) {
        snprintf(lastError, sizeof lastError, "SPI unlock failed: key missing, malformed or wrong");
        return -1;
    }
    return te2OpenTrans(trans);
}

int32_t te2Close(void)
{
    ENTER;
    isOpen = 0;
    LEAVE(0, "No error");
}

int32_t te2GetSize(uint16_t *size)
{
    int32_t rc;
    ENTER;
    if ((rc = checkDevice(devPos))) DONE(rc);
    *size = (uint16_t)(words / 64);
    LEAVE(0, "No error");
}

int32_t te2GetInfo(uint16_t *devSel, uint16_t *addrBytes)
{
    int32_t rc;
    ENTER;
    if ((rc = checkDevice(devPos))) DONE(rc);
    *devSel = 0;
    *addrBytes = words <= 16 * 64 ? 1 : 2;
    LEAVE(0, "No error");
}

int32_t te2Fill(uint16_t value, int32_t blocking)
{
    return single(FILL, value, NULL, blocking);
}

int32_t te2Program(const char *file, int32_t blocking)
{
    return single(PROGRAM, 0, file, blocking);
}

int32_t te2Verify(const char *file, int32_t blocking)
{
    return single(VERIFY, 0, file, blocking);
}

int32_t te2Dump(const char *file, int32_t blocking)
{
    return single(DUMP, 0, file, blocking);
}

int32_t te2FillBroad(uint16_t value, uint16_t mask, int32_t blocking)
{
    return broadcast(FILL, value, NULL, mask, blocking);
}

int32_t te2ProgramBroad(const char *file, uint16_t mask, int32_t blocking)
{
    return broadcast(PROGRAM, 0, file, mask, blocking);
}

/* Words 0-2 of a BlueCore EEPROM: the header, whose words sum to 0 (mod 0x10000). */
int32_t te2WriteBcHeader(void)
{
    int32_t rc;
    ENTER;
    if ((rc = checkDevice(devPos))) DONE(rc);
    if (strcasecmp(setting("TE2_SIM_CHIP", "BlueCore"), "BlueCore"))
        LEAVE(19, "Chip family %s has no BlueCore header", setting("TE2_SIM_CHIP", ""));
    mem[devPos][0] = 0xBC01;
    mem[devPos][1] = 0x0001;
    mem[devPos][2] = 0x43FE;
    LEAVE(0, "No error");
}

int32_t te2IsBusy(void)
{
    return 0;
}

int32_t te2GetResult(void)
{
    int32_t rc;
    ENTER;
    rc = lastResult;
    pthread_mutex_unlock(&mu);
    return rc;
}

int32_t te2GetDetectedDevices(uint16_t *mask)
{
    *mask = detected;
    return 0;
}

int32_t te2GetFailedDevices(uint16_t *mask)
{
    *mask = failed;
    return 0;
}

int32_t te2SetI2cPios(uint8_t pioSda, uint8_t pioScl, uint8_t pioWp)
{
    ENTER;
    if (!isOpen) LEAVE(-1, "No session open: call te2Open first");
    sda = pioSda;
    scl = pioScl;
    LEAVE(0, "No error");
}

const char *te2GetLastError(void)
{
    return lastError;
}
