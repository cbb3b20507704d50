/* Stand-in for the TestFlash library (TestFlash.dll): programs flash over SPI on one device at a
 * time (fl*), on many devices each on its own SPI port (flm*), on the positions of a gang
 * programmer, and reads/writes a device's persistent store (open_ps ... close_ps).
 * It simulates healthy devices in memory: SPI ports 0..31 and gang positions 0..15, each with a
 * sparse word memory per flash type (0 standard, 1 SPI, 2 SQIF; erased words read FFFF), the
 * firmware ids of the image last programmed and a persistent store. Program files are read for
 * real (lines "@AAAA VVVV": hex word address and value; "#loader <hexid> <name>" and
 * "#stack <hexid> <name>" give the firmware ids; other lines are comments). Programming takes
 * simulated time, blocking or in a spawned thread, and can be aborted by a close.
 * Simulated hardware, read at call time from the environment:
 *   TF_SIM_USB_DEVICES   devices present on SPI ports 0..N-1 (default 16, at most 32)
 *   TF_SIM_GANG          gang positions 0..G-1 populated on a legacy connection (default 16)
 *   TF_SIM_UNLOCK_KEY    the devices' SPI unlock key, 16 hex digits (default 0123456789abcdef)
 *   TF_SIM_PROGRAM_MS    time one programming run takes (default 1000)
 *   TF_SIM_UNPOWERED_FILE  a file holding a hex mask of the SPI ports without power, re-read on
 *                        every call: they cannot be opened, and other calls on them fail with
 *                        FLASH_ERROR_XAP_ERROR */
#include <ctype.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>

#define NPORT 32
#define NGANG 16
#define NDEV (NPORT + NGANG)      /* gang position p is device NPORT + p */
#define PS_KEYS 32
#define PS_WORDS 64

#define ERR_VERIFY 2              /* FLASH_ERROR_VERIFY_FAILED */
#define ERR_XAP 10                /* FLASH_ERROR_XAP_ERROR: the device does not answer */
#define E_ABSENT 0x1001           /* device-level: no device on that port */
#define E_OPEN 0x1002             /* library-level: device already open */
#define E_CLOSED 0x1003           /* library-level: device not open */
#define E_BUSY 0x1004             /* library-level: device busy with a spawned program */
#define E_KEY 0x1005              /* unlock key malformed (library) or wrong (device) */
#define E_ARG 0x1006              /* bad argument, or no program file loaded */

typedef struct { uint32_t addr; uint16_t val; } word_t;
typedef struct { word_t *w; size_t n, cap; } mem_t;
typedef struct { uint32_t id; char name[64]; } fwid_t;
typedef struct { mem_t words; fwid_t loader, stack; int loaded; } image_t;
typedef struct { uint16_t key, store, len, w[PS_WORDS]; } pskey_t;
struct op;
typedef struct {
    int open, type, progress, err, abort;
    unsigned dl_ms;
    struct op *op;                /* programming run in progress, NULL when idle */
    mem_t mem[3];
    fwid_t loader, stack;
    pskey_t ps[PS_KEYS];
} sim_dev;
typedef struct op { int spawn, n, idx[NDEV]; unsigned ms; image_t img; } op_t;

static pthread_mutex_t mx = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cv = PTHREAD_COND_INITIALIZER;
static sim_dev devs[NDEV];
static image_t limg, mimg;        /* files loaded through fl* and through flm* */
static int leg_port = -1;         /* the legacy connection */
static uint64_t leg_mask;         /* devices of the last legacy operation */
static uint32_t leg_bits, m_bits; /* bit error fields */
static int ps_port = -1;
static uint16_t ps_stores = 7;
static __thread int m_last;       /* flmGetLastError is per thread */

static int envint(const char *name, int def)
{
    const char *s = getenv(name);
    return s && *s ? (int)strtol(s, NULL, 0) : def;
}

static uint32_t unpowered(void)
{
    const char *f = getenv("TF_SIM_UNPOWERED_FILE");
    unsigned m = 0;
    FILE *fp = f && *f ? fopen(f, "r") : NULL;
    if (fp) { if (fscanf(fp, "%x", &m) != 1) m = 0; fclose(fp); }
    return m;
}

/* A device answers on SPI port i */
static int present(int i)
{
    return i >= 0 && i < NPORT && i < envint("TF_SIM_USB_DEVICES", 16) && !(unpowered() >> i & 1);
}

static int gangs(void)
{
    int g = envint("TF_SIM_GANG", 16);
    return g > NGANG ? NGANG : g;
}

static uint16_t mem_get(const mem_t *m, uint32_t a)
{
    size_t lo = 0, hi = m->n;
    while (lo < hi) {
        size_t mid = (lo + hi) / 2;
        if (m->w[mid].addr == a) return m->w[mid].val;
        if (m->w[mid].addr < a) lo = mid + 1; else hi = mid;
    }
    return 0xFFFF;
}

static void mem_set(mem_t *m, uint32_t a, uint16_t v)
{
    size_t lo = 0, hi = m->n;
    while (lo < hi) {
        size_t mid = (lo + hi) / 2;
        if (m->w[mid].addr < a) lo = mid + 1; else hi = mid;
    }
    if (lo < m->n && m->w[lo].addr == a) { m->w[lo].val = v; return; }
    if (m->n == m->cap) m->w = realloc(m->w, (m->cap = m->cap ? 2 * m->cap : 64) * sizeof(word_t));
    memmove(m->w + lo + 1, m->w + lo, (m->n - lo) * sizeof(word_t));
    m->w[lo].addr = a;
    m->w[lo].val = v;
    m->n++;
}

static void put_str(char *dst, const char *src, size_t cap)
{
    if (dst && cap) { strncpy(dst, src, cap - 1); dst[cap - 1] = 0; }
}

/* Parses a program file; 0 on success, -1 if unreadable, malformed or without words. */
static int read_image(image_t *img, const char *path)
{
    char p[1024], line[512], name[64];
    image_t in = {{0}};
    size_t i;
    FILE *fp;
    if (!path) return -1;
    for (i = 0; path[i] && i < sizeof p - 1; i++) p[i] = path[i] == '\\' ? '/' : path[i];
    p[i] = 0;
    if (!(fp = fopen(p, "r"))) return -1;
    while (fgets(line, sizeof line, fp)) {
        unsigned a, v;
        int used = 0;
        if (line[0] == '@') {
            if (sscanf(line, "@%8x %x %n", &a, &v, &used) != 2 || line[used] || v > 0xFFFF) {
                free(in.words.w);
                fclose(fp);
                return -1;
            }
            if (in.words.n == in.words.cap)
                in.words.w = realloc(in.words.w, (in.words.cap = in.words.cap ? 2 * in.words.cap : 64) * sizeof(word_t));
            in.words.w[in.words.n].addr = a;
            in.words.w[in.words.n++].val = (uint16_t)v;
        } else if (sscanf(line, "#loader %x %63s", &a, name) == 2) {
            in.loader.id = a;
            strcpy(in.loader.name, name);
        } else if (sscanf(line, "#stack %x %63s", &a, name) == 2) {
            in.stack.id = a;
            strcpy(in.stack.name, name);
        }
    }
    fclose(fp);
    if (!in.words.n) return -1;
    free(img->words.w);
    in.loaded = 1;
    *img = in;
    return 0;
}

static void dev_fail(int i, int err, uint32_t *bits)
{
    devs[i].err = err;
    if (bits && i < NPORT) *bits |= 1u << i;
}

static void dev_ok(int i, uint32_t *bits)
{
    devs[i].err = 0;
    if (bits && i < NPORT) *bits &= ~(1u << i);
}

/* Library-level checks (with mx held): every device open (the legacy connection opens no
 * device); for erase, program and verify also none in a spawned program, while blocking programs
 * are waited out. Returns 0, or -1 with the per-thread last error set. */
static int claim(uint64_t mask, int legacy, int busy)
{
    for (;;) {
        int wait = 0, i;
        for (i = 0; i < NDEV; i++) {
            if (!(mask >> i & 1)) continue;
            if (!legacy && !devs[i].open) return m_last = E_CLOSED, -1;
            if (busy && devs[i].op && devs[i].op->spawn) return m_last = E_BUSY, -1;
            if (busy && devs[i].op) wait = 1;
        }
        if (!wait) return 0;
        pthread_cond_wait(&cv, &mx);
    }
}

/* Aborts the programming runs of the devices in mask and waits up to 20 ms for them to stop. */
static void abort_ops(uint64_t mask)
{
    struct timespec t;
    int i, busy = 0;
    for (i = 0; i < NDEV; i++)
        if ((mask >> i & 1) && devs[i].op) devs[i].abort = busy = 1;
    clock_gettime(CLOCK_REALTIME, &t);
    t.tv_nsec += 20000000;
    if (t.tv_nsec >= 1000000000) { t.tv_sec++; t.tv_nsec -= 1000000000; }
    while (busy) {
        if (pthread_cond_timedwait(&cv, &mx, &t)) break;
        for (busy = 0, i = 0; i < NDEV; i++)
            if ((mask >> i & 1) && devs[i].op) busy = 1;
    }
}

static unsigned ms_since(const struct timespec *t0)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (unsigned)((t.tv_sec - t0->tv_sec) * 1000 + (t.tv_nsec - t0->tv_nsec) / 1000000);
}

/* Runs a programming run to its end: progress climbs with the time spent; a device is written
 * only when its run completes, and an aborted device is left as it was. */
static void *op_run(void *arg)
{
    op_t *op = arg;
    struct timespec t0;
    int left = 1;
    clock_gettime(CLOCK_MONOTONIC, &t0);
    while (left) {
        unsigned el;
        int k;
        usleep(10000);
        el = ms_since(&t0);
        pthread_mutex_lock(&mx);
        for (left = 0, k = 0; k < op->n; k++) {
            sim_dev *d = &devs[op->idx[k]];
            size_t j;
            if (d->op != op) continue;
            if (!d->abort && el < op->ms) { d->progress = (int)(el * 100 / op->ms); left = 1; continue; }
            if (!d->abort) {
                for (j = 0; j < op->img.words.n; j++)
                    mem_set(&d->mem[d->type], op->img.words.w[j].addr, op->img.words.w[j].val);
                if (d->type == 0) { d->loader = op->img.loader; d->stack = op->img.stack; }
                d->dl_ms = el;
            }
            d->op = NULL;
            d->progress = 100;
        }
        pthread_cond_broadcast(&cv);
        pthread_mutex_unlock(&mx);
    }
    free(op->img.words.w);
    free(op);
    return NULL;
}

/* Programs img into the devices in mask (with mx held; released on return). Unpowered devices
 * fail at once; the rest are programmed in parallel, here or in a spawned thread. */
static int program(uint64_t mask, const image_t *img, int spawn, int legacy, uint32_t *bits)
{
    op_t *op;
    uint32_t off = unpowered();
    int i, r = 0;
    pthread_t th;
    if (claim(mask, legacy, 1)) { pthread_mutex_unlock(&mx); return -1; }
    if (!img->loaded) { pthread_mutex_unlock(&mx); return m_last = E_ARG, -1; }
    op = calloc(1, sizeof *op);
    op->spawn = spawn;
    op->ms = (unsigned)envint("TF_SIM_PROGRAM_MS", 1000);
    op->img = *img;
    op->img.words.w = malloc(img->words.n * sizeof(word_t));
    memcpy(op->img.words.w, img->words.w, img->words.n * sizeof(word_t));
    for (i = 0; i < NDEV; i++) {
        if (!(mask >> i & 1)) continue;
        if (i < NPORT && (off >> i & 1)) { dev_fail(i, ERR_XAP, bits); r = -2; continue; }
        dev_ok(i, bits);
        devs[i].op = op;
        devs[i].abort = 0;
        devs[i].progress = 0;
        op->idx[op->n++] = i;
    }
    if (legacy) leg_mask = mask;
    pthread_mutex_unlock(&mx);
    if (!spawn) op_run(op);
    else if (pthread_create(&th, NULL, op_run, op) == 0) pthread_detach(th);
    return r;
}

enum { D_ERASE, D_VERIFY, D_TYPE, D_NONE };

/* Erase, verify, set type or a plain device call on the devices in mask (with mx held). Returns
 * 0, -1 for a library-level error, or -2 with the failing devices' bits and errors set. */
static int dev_call(uint64_t mask, int what, int arg, int legacy, uint32_t *bits)
{
    uint32_t off = unpowered();
    const image_t *img = legacy ? &limg : &mimg;
    int i, r = 0;
    if ((what == D_TYPE && arg > 2) || (what == D_VERIFY && !img->loaded)) return m_last = E_ARG, -1;
    if (claim(mask, legacy, what <= D_VERIFY)) return -1;
    for (i = 0; i < NDEV; i++) {
        sim_dev *d = &devs[i];
        size_t j;
        if (!(mask >> i & 1)) continue;
        if (i < NPORT && (off >> i & 1)) { dev_fail(i, ERR_XAP, bits); r = -2; continue; }
        dev_ok(i, bits);
        if (what == D_TYPE) d->type = arg;
        if (what == D_ERASE) {
            d->mem[d->type].n = 0;
            if (d->type == 0) d->loader = d->stack = (fwid_t){0};
        }
        if (what == D_VERIFY) {
            const mem_t *w = &img->words;
            for (j = 0; j < w->n; j++)
                if (mem_get(&d->mem[d->type], w->w[j].addr) != w->w[j].val) { dev_fail(i, ERR_VERIFY, bits); r = -2; break; }
        }
    }
    return r;
}

static int spiport(const char *trans)
{
    const char *s = trans ? strstr(trans, "SPIPORT=") : NULL;
    return s ? atoi(s + 8) : -1;
}

/* 1 for a key of 16 hex digits, 0 for a malformed one */
static int key_ok(const char *key)
{
    int i;
    for (i = 0; key && isxdigit((unsigned char)key[i]); i++) ;
    return key && i == 16 && !key[i];
}

static int key_right(const char *key)
{
    const char *k = getenv("TF_SIM_UNLOCK_KEY");
    return !strcasecmp(key, k && *k ? k : "0123456789abcdef");
}

/* ---------------------------------------------------------------- legacy (fl*) */

static int l_open(int port, int unlock, const char *key)
{
    int r = -1;
    pthread_mutex_lock(&mx);
    if (present(port) && (!unlock || (key_ok(key) && key_right(key)))) {
        if (leg_port >= 0) abort_ops(leg_mask | 1ull << leg_port);
        leg_port = port;
        leg_mask = 0;
        leg_bits = 0;
        devs[port].type = 0;
        r = 0;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int flInit(int p, int xtal, int dly, int tp) { return l_open(p, 0, NULL); }
int flInitSpiUnlock(int p, int xtal, int dly, int tp, const char *key) { return l_open(p, 1, key); }
int flInitTrans(const char *trans, int xtal, int dly) { return l_open(spiport(trans), 0, NULL); }
int flInitSpiUnlockTrans(const char *trans, int xtal, int dly, const char *key) { return l_open(spiport(trans), 1, key); }

int flClose(void)
{
    pthread_mutex_lock(&mx);
    if (leg_port >= 0) abort_ops(leg_mask | 1ull << leg_port);
    leg_port = -1;
    pthread_mutex_unlock(&mx);
    return 0;
}

/* A call on the legacy connection's device; erase also reaches the gang positions. */
static int l_call(int what, int arg)
{
    int r = -1;
    pthread_mutex_lock(&mx);
    if (leg_port >= 0) {
        uint64_t mask = 1ull << leg_port;
        int p;
        if (what == D_ERASE)
            for (p = 0; p < gangs(); p++) { mask |= 1ull << (NPORT + p); devs[NPORT + p].type = devs[leg_port].type; }
        r = dev_call(mask, what, arg, 1, NULL);
        if (r == -2) r = what == D_VERIFY && devs[leg_port].err == ERR_VERIFY ? ERR_VERIFY : -1;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int flStopProcessor(void) { return l_call(D_NONE, 0); }
int flResetAndStart(void) { return l_call(D_NONE, 0); }
int flErase(void) { return l_call(D_ERASE, 0); }
int flVerify(void) { return l_call(D_VERIFY, 0); }
int flSetFlashType(uint8_t type) { return l_call(D_TYPE, type); }
int flSetPios(uint8_t sclk, uint8_t miso, uint8_t other) { return l_call(D_NONE, 0); }

int flReadProgramFiles(const char *file)
{
    int r;
    pthread_mutex_lock(&mx);
    r = read_image(&limg, file);
    pthread_mutex_unlock(&mx);
    return r;
}

static int l_program(int spawn)
{
    pthread_mutex_lock(&mx);
    if (leg_port < 0) { pthread_mutex_unlock(&mx); return -1; }
    return program(1ull << leg_port, &limg, spawn, 1, NULL) ? -1 : 0;
}

int flProgramBlock(void) { return l_program(0); }
int flProgramSpawn(void) { return l_program(1); }

/* mask 0 programs every populated position; an unpopulated one in mask fails the call. */
static int gang_program(uint16_t mask, int spawn)
{
    int p, g = gangs(), r;
    uint64_t devmask = 0;
    pthread_mutex_lock(&mx);
    if (leg_port < 0) { pthread_mutex_unlock(&mx); return -1; }
    leg_bits = 0;
    for (p = 0; p < NGANG; p++) {
        if (mask && !(mask >> p & 1)) continue;
        if (p >= g) { if (mask) leg_bits |= 1u << p; continue; }
        devmask |= 1ull << (NPORT + p);
        devs[NPORT + p].type = devs[leg_port].type;
    }
    r = program(devmask, &limg, spawn, 1, NULL);
    return r || leg_bits ? -1 : 0;
}

int flGangProgramBlock(uint16_t mask, int a, int b, int c) { return gang_program(mask, 0); }
int flGangProgramSpawn(uint16_t mask, int a, int b, int c) { return gang_program(mask, 1); }

uint16_t flGetDetectedDevices(void)
{
    return (uint16_t)((1u << gangs()) - 1);
}

/* Aggregate over the devices of the last legacy operation: least progress, first error, longest
 * download time. */
static int l_sum(int what)
{
    int i, r = what == 0 ? 100 : 0;
    pthread_mutex_lock(&mx);
    for (i = 0; i < NDEV; i++) {
        if (!(leg_mask >> i & 1)) continue;
        if (what == 0 && devs[i].progress < r) r = devs[i].progress;
        if (what == 1 && !r) r = devs[i].err;
        if (what == 2 && (int)devs[i].dl_ms > r) r = (int)devs[i].dl_ms;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int flGetProgress(void) { return l_sum(0); }
int flGetLastError(void) { return l_sum(1); }
uint32_t flGetDownloadTime(void) { return (uint32_t)l_sum(2); }
uint32_t flGetBitErrorField(void) { return leg_bits; }

int flGetVersion(char *v)
{
    put_str(v, "TestFlash stand-in 1.0", 32);
    return 0;
}

int flGetAvailableSpiPorts(uint16_t *maxLen, char *ports, char *trans, uint16_t *count)
{
    char p[NPORT * 12] = "", t[NPORT * 28] = "";
    int i, n = envint("TF_SIM_USB_DEVICES", 16);
    size_t need;
    if (n > NPORT) n = NPORT;
    for (i = 0; i < n; i++) {
        sprintf(p + strlen(p), "%sUSBSPI%d", i ? "," : "", i);
        sprintf(t + strlen(t), "%sSPITRANS=USB SPIPORT=%d", i ? "," : "", i);
    }
    need = strlen(t) + 1;
    if (need > *maxLen) { *maxLen = (uint16_t)need; return -1; }
    strcpy(ports, p);
    strcpy(trans, t);
    *count = (uint16_t)n;
    return 0;
}

static int get_ids(const fwid_t *l, const fwid_t *s, uint32_t *ldrId, char *lName, uint32_t *stkId, char *sName, uint16_t maxLen)
{
    *ldrId = l->id;
    *stkId = s->id;
    put_str(lName, l->name, maxLen);
    put_str(sName, s->name, maxLen);
    return 0;
}

int flGetFirmwareIds(uint8_t src, uint32_t *ldrId, char *lName, uint32_t *stkId, char *sName, uint16_t maxLen)
{
    int r = -1;
    pthread_mutex_lock(&mx);
    if (leg_port >= 0 && src == 0) r = get_ids(&devs[leg_port].loader, &devs[leg_port].stack, ldrId, lName, stkId, sName, maxLen);
    else if (leg_port >= 0 && limg.loaded) r = get_ids(&limg.loader, &limg.stack, ldrId, lName, stkId, sName, maxLen);
    pthread_mutex_unlock(&mx);
    return r;
}

/* Fixed geometry of the simulated flash parts, by type */
static int flash_info(int type, uint16_t *sectors, uint16_t *mbits, uint32_t *manId, uint32_t *devId)
{
    static const uint32_t info[3][4] = {{64, 8, 0x5A, 0x22C9}, {32, 4, 0xA5, 0x2013}, {128, 16, 0x3C, 0x4015}};
    *sectors = (uint16_t)info[type][0];
    *mbits = (uint16_t)info[type][1];
    *manId = info[type][2];
    *devId = info[type][3];
    return 0;
}

int flGetFlashInfo(uint16_t *sectors, uint16_t *mbits, uint32_t *manId, uint32_t *devId)
{
    return leg_port < 0 ? -1 : flash_info(devs[leg_port].type, sectors, mbits, manId, devId);
}

/* ---------------------------------------------------------------- multi (flm*) */

static int m_open(uint32_t mask, int tport, int unlock, const char *key)
{
    int i, r = 0;
    pthread_mutex_lock(&mx);
    for (i = 0; i < NPORT; i++)
        if ((mask >> i & 1) && devs[i].open) r = -1, m_last = E_OPEN;
    if (!r && unlock && !key_ok(key)) r = -1, m_last = E_KEY;
    for (i = 0; !r && i < NPORT; i++) {
        if (!(mask >> i & 1)) continue;
        if (!present(i) || (tport != -2 && !present(tport))) dev_fail(i, E_ABSENT, &m_bits);
        else if (unlock && !key_right(key)) dev_fail(i, E_KEY, &m_bits);
        else dev_ok(i, &m_bits);
    }
    for (i = 0; !r && i < NPORT; i++)
        if ((mask >> i & 1) && devs[i].err) r = -2;
    for (i = 0; !r && i < NPORT; i++)
        if (mask >> i & 1) { devs[i].open = 1; devs[i].type = 0; }
    pthread_mutex_unlock(&mx);
    return r;
}

int flmOpen(uint32_t mask, int xtal, int tp) { return m_open(mask, -2, 0, NULL); }
int flmOpenSpiUnlock(uint32_t mask, int xtal, int tp, const char *key) { return m_open(mask, -2, 1, key); }
int flmOpenTrans(uint32_t mask, const char *trans, int xtal) { return m_open(mask, spiport(trans), 0, NULL); }
int flmOpenSpiUnlockTrans(uint32_t mask, const char *trans, int xtal, const char *key) { return m_open(mask, spiport(trans), 1, key); }

int flmClose(uint32_t mask)
{
    int i;
    pthread_mutex_lock(&mx);
    abort_ops(mask);
    for (i = 0; i < NPORT; i++)
        if (mask >> i & 1) devs[i].open = 0;
    pthread_mutex_unlock(&mx);
    return 0;
}

static int m_call(uint32_t mask, int what, int arg)
{
    int r;
    pthread_mutex_lock(&mx);
    r = dev_call(mask, what, arg, 0, &m_bits);
    pthread_mutex_unlock(&mx);
    return r;
}

int flmStopProcessor(uint32_t mask) { return m_call(mask, D_NONE, 0); }
int flmResetAndStart(uint32_t mask) { return m_call(mask, D_NONE, 0); }
int flmEraseBlock(uint32_t mask) { return m_call(mask, D_ERASE, 0); }
int flmVerifyBlock(uint32_t mask, int a) { return m_call(mask, D_VERIFY, 0); }
int flmSetFlashType(uint32_t mask, uint8_t type) { return m_call(mask, D_TYPE, type); }
int flmSetPios(uint32_t mask, uint8_t sclk, uint8_t miso, uint8_t other) { return m_call(mask, D_NONE, 0); }

int flmReadProgramFiles(const char *file)
{
    int r;
    pthread_mutex_lock(&mx);
    r = read_image(&mimg, file);
    pthread_mutex_unlock(&mx);
    return r;
}

int flmProgramBlock(uint32_t mask, int a, int b, int c)
{
    pthread_mutex_lock(&mx);
    return program(mask, &mimg, 0, 0, &m_bits);
}

int flmProgramSpawn(uint32_t mask, int a, int b, int c)
{
    pthread_mutex_lock(&mx);
    return program(mask, &mimg, 1, 0, &m_bits);
}

uint32_t flmGetBitErrorField(void) { return m_bits; }
int flmGetLastError(void) { return m_last; }
int flmGetDeviceError(int dev) { return dev >= 0 && dev < NPORT ? devs[dev].err : -1; }
int flmGetDeviceProgress(int dev) { return dev >= 0 && dev < NPORT ? devs[dev].progress : -1; }
uint32_t flmGetDeviceDownloadTime(int dev) { return dev >= 0 && dev < NPORT ? devs[dev].dl_ms : 0; }

int flmGetDeviceFirmwareIds(int dev, uint32_t *ldrId, char *lName, uint32_t *stkId, char *sName, uint16_t maxLen)
{
    int r = -1;
    pthread_mutex_lock(&mx);
    if (dev >= 0 && dev < NPORT && devs[dev].open)
        r = get_ids(&devs[dev].loader, &devs[dev].stack, ldrId, lName, stkId, sName, maxLen);
    pthread_mutex_unlock(&mx);
    return r;
}

int flmGetFileFirmwareIds(uint32_t *ldrId, char *lName, uint32_t *stkId, char *sName, uint16_t maxLen)
{
    int r = -1;
    pthread_mutex_lock(&mx);
    if (mimg.loaded) r = get_ids(&mimg.loader, &mimg.stack, ldrId, lName, stkId, sName, maxLen);
    pthread_mutex_unlock(&mx);
    return r;
}

int flmGetDeviceFlashInfo(int dev, uint16_t *sectors, uint16_t *mbits, uint32_t *manId, uint32_t *devId)
{
    if (dev < 0 || dev >= NPORT || !devs[dev].open) return -1;
    return flash_info(devs[dev].type, sectors, mbits, manId, devId);
}

/* Gives the device number of a transport and its short form "SPIPORT=n". */
int flmConvertSpiPort(const char *trans, char *out, uint32_t *dev)
{
    int n = spiport(trans);
    if (n < 0 || n >= NPORT) return -1;
    sprintf(out, "SPIPORT=%d", n);
    *dev = (uint32_t)n;
    return 0;
}

/* ---------------------------------------------------------------- persistent store (1 = pass) */

/* The device's PS entry for key in one store, or a free entry if add is set; NULL if none. */
static pskey_t *ps_find(uint16_t key, uint16_t store, int add)
{
    pskey_t *ps = devs[ps_port].ps;
    int i;
    for (i = 0; i < PS_KEYS; i++)
        if (ps[i].store == store && ps[i].key == key) return &ps[i];
    for (i = 0; add && i < PS_KEYS; i++)
        if (!ps[i].store) { ps[i].store = store; ps[i].key = key; return &ps[i]; }
    return NULL;
}

int open_ps(int port, int opt)
{
    static const uint16_t bdaddr[4] = {0x00A5, 0x5A00, 0x0002, 0x1234};
    int r = 0;
    pthread_mutex_lock(&mx);
    if (present(port)) {
        pskey_t *k;
        ps_port = port;
        ps_stores = 7;
        if (!(k = ps_find(1, 2, 0)) && (k = ps_find(1, 2, 1))) { k->len = 4; memcpy(k->w, bdaddr, sizeof bdaddr); }
        r = 1;
    }
    pthread_mutex_unlock(&mx);
    return r;
}

int close_ps(void) { ps_port = -1; return 1; }

int set_stores(uint16_t stores)
{
    ps_stores = stores & 15 ? stores & 15 : 7;
    return 1;
}

/* The device's stack id, and its name as one character per word */
int get_firmware_id(int32_t *id, uint16_t *buf, uint32_t ver)
{
    int i;
    if (ps_port < 0) return 0;
    pthread_mutex_lock(&mx);
    *id = (int32_t)devs[ps_port].stack.id;
    for (i = 0; i < 32 && devs[ps_port].stack.name[i]; i++) buf[i] = (uint8_t)devs[ps_port].stack.name[i];
    buf[i] = 0;
    pthread_mutex_unlock(&mx);
    return 1;
}

/* Looks in I, F, R, T within the store mask */
int read_ps(uint16_t key, uint16_t *data, uint16_t maxW, uint16_t *len)
{
    pskey_t *k = NULL;
    uint16_t s;
    if (ps_port < 0) return 0;
    pthread_mutex_lock(&mx);
    for (s = 1; s <= 8 && !k; s <<= 1)
        if (ps_stores & s) k = ps_find(key, s, 0);
    if (k) {
        memcpy(data, k->w, (k->len < maxW ? k->len : maxW) * sizeof(uint16_t));
        *len = k->len;
    }
    pthread_mutex_unlock(&mx);
    return k != NULL;
}

/* Writes into the first store of the mask. The store holds keys below 0x400 only: a write to
 * any other key is dropped. */
int write_ps(uint16_t key, const uint16_t *data, uint16_t len)
{
    pskey_t *k;
    uint16_t s = 1;
    if (ps_port < 0 || len > PS_WORDS) return 0;
    if (key >= 0x400) return 1;
    pthread_mutex_lock(&mx);
    while (!(ps_stores & s)) s <<= 1;
    if ((k = ps_find(key, s, 1))) { k->len = len; memcpy(k->w, data, len * sizeof(uint16_t)); }
    pthread_mutex_unlock(&mx);
    return k != NULL;
}

int write_ps_verify(uint16_t key, const uint16_t *data, uint16_t len)
{
    uint16_t back[PS_WORDS], n = 0, s = ps_stores, r;
    if (!write_ps(key, data, len)) return 0;
    set_stores(s & -s);
    r = read_ps(key, back, PS_WORDS, &n) && n == len && !memcmp(back, data, len * sizeof(uint16_t));
    ps_stores = s;
    return r;
}

int clear_ps(uint16_t key)
{
    uint16_t s;
    pskey_t *k;
    if (ps_port < 0) return 0;
    pthread_mutex_lock(&mx);
    for (s = 1; s <= 8; s <<= 1)
        if ((ps_stores & s) && (k = ps_find(key, s, 0))) k->store = 0;
    pthread_mutex_unlock(&mx);
    return 1;
}

__attribute__((constructor)) static void init(void)
{
    int i;
    for (i = 0; i < NDEV; i++) devs[i].progress = 100;
}
