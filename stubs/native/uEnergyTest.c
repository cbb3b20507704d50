/*
 * Stand-in for uEnergyTest.dll, the native library both programs (the TrueTest Tester's
 * uEnergyTest subject and the uEnergyTest app) use to drive the chip over SPI. There is no chip
 * here: it simulates one healthy chip per SPI transport ("USB SPI 0".."USB SPI 15"; no transport
 * means port 0) in memory, with an EEPROM (type 1) and an SPI flash (type 2) of 65536 words each,
 * and does the real work on the files it is handed: CS key databases (.xml), key files (.keyr),
 * images (.xuv word addresses, .img byte addresses) and ptest firmware info (.xbv lines
 * build_info=, build_id=, cs_version=, api_version=). One global mutex makes every call safe
 * under the parallel-burn threads. Return codes follow the callers: -1 bad transport, -6 wrong
 * state, -10 bad parameter or short buffer (real length written back), -24 no custom NVM data,
 * -40 file/format failure, -41 bad handle.
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <stdarg.h>
#include <ctype.h>
#include <time.h>
#include <pthread.h>
#include <sys/stat.h>

#define NWORDS 65536
#define NCHIPS 16
#define MAXKEYS 128
#define MAXLEN 64
#define HBASE 0x10000u

typedef struct { uint16_t w[NWORDS]; uint8_t p[NWORDS]; } img_t;   /* word map + programmed flags */
typedef struct { char name[64]; int off, len; uint16_t def; } ukey_t;
typedef struct { char info[256]; unsigned id, csver, api; } fw_t;
enum { C_EMPTY, C_KEYR, C_IMAGE };

typedef struct {
    int failed, chip, ctype, csonly, nkeys, kver, fwLoaded;
    char err[512];
    ukey_t keys[MAXKEYS];
    img_t *img;                                        /* image cache */
    uint16_t kv[MAXKEYS][MAXLEN]; uint8_t kp[MAXKEYS]; /* keyr cache */
    unsigned otau;                                     /* OTAU selector, byte offset */
    uint8_t unl[2][NWORDS / 8];                        /* unlocked NVM words */
    fw_t fw;
    long txStart, rxStart; unsigned txNum;
    uint32_t pioDir, pioState; uint16_t aio[4];
} uet_t;

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static uet_t **reg; static unsigned nreg;
static img_t *chips[NCHIPS][2];
static char gerr[256] = "Invalid handle";
static const ukey_t builtin[] = { {"crystal_ftrim", 0, 1, 0x20}, {"nvm_size", 1, 1, 32},
                                  {"user_keys", 4, 8, 0}, {"bdaddr", 12, 3, 0} };

static int seterr(uet_t *h, int rc, const char *fmt, ...)
{
    va_list ap; va_start(ap, fmt); vsnprintf(h->err, sizeof h->err, fmt, ap); va_end(ap);
    return rc;
}
#define ENTER uet_t *h; int rc; pthread_mutex_lock(&mu); if ((rc = geth(hh, &h)) != 0) goto out;
#define LEAVE out: pthread_mutex_unlock(&mu); return rc;
#define FAIL(c, ...) do { rc = seterr(h, c, __VA_ARGS__); goto out; } while (0)
#define CHKTYPE(t) if ((t) != 1 && (t) != 2) FAIL(-10, "Invalid NVM type %d", (t))

static uet_t *lookup(void *hh)
{
    uintptr_t v = (uintptr_t)hh;
    return (v >= HBASE && v < HBASE + nreg) ? reg[v - HBASE] : NULL;
}
static int geth(void *hh, uet_t **h)
{
    *h = lookup(hh);
    if (*h && !(*h)->failed) return 0;
    snprintf(*h ? (*h)->err : gerr, sizeof gerr, "Invalid handle %p%s", hh, *h ? " (its open failed)" : "");
    return -41;
}

/* ---------- files ---------- */
static char *fixpath(const char *p, char *out)
{
    snprintf(out, 1024, "%s", p ? p : "");
    for (char *s = out; *s; s++) if (*s == '\\') *s = '/';
    return out;
}
static int hasext(const char *p, const char *e)
{
    const char *d = strrchr(p, '.');
    return d && !strchr(d, '/') && !strcasecmp(d + 1, e);
}
static int parsenum(const char *s, char **end, unsigned long *v)
{
    *v = (s[0] == '0' && (s[1] == 'x' || s[1] == 'X')) ? strtoul(s + 2, end, 16) : strtoul(s, end, 10);
    return *end != s && !(s[0] == '0' && (s[1] == 'x' || s[1] == 'X') && *end == s + 2);
}
static char *trim(char *s)
{
    while (isspace((unsigned char)*s)) s++;
    char *e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}
static int load_image(const char *path, int bytes, img_t *im)
{
    FILE *f = fopen(path, "r"); char line[512]; int ok = 1;
    if (!f) return 0;
    memset(im, 0, sizeof *im);
    while (ok && fgets(line, sizeof line, f)) {
        char *s = trim(line); unsigned a, v;
        if (!*s || *s == '#' || (s[0] == '/' && s[1] == '/')) continue;
        ok = sscanf(s, "@%x %x", &a, &v) == 2 && v <= 0xFFFF && !(bytes && (a & 1));
        if (bytes) a /= 2;
        if (ok && (ok = a < NWORDS)) { im->w[a] = v; im->p[a] = 1; }
    }
    fclose(f);
    return ok;
}
static int key_find(uet_t *h, const char *name)
{
    for (int k = 0; k < h->nkeys; k++) if (!strcmp(h->keys[k].name, name)) return k;
    return -1;
}
static int load_keyr(uet_t *h, const char *path, uint16_t kv[][MAXLEN], uint8_t *kp, int *ver)
{
    FILE *f = fopen(path, "r"); char line[2048]; int ok = 1;
    if (!f) return 0;
    memset(kp, 0, MAXKEYS); *ver = -1;
    while (ok && fgets(line, sizeof line, f)) {
        char *s = trim(line), *eq, *e; unsigned long v; int k, n = 0; uint16_t vals[MAXLEN];
        if (!*s || *s == '#') continue;
        if (*s == '!') { if (!strncmp(s, "!version", 8) && parsenum(trim(s + 8), &e, &v)) *ver = (int)v; continue; }
        if (!(eq = strchr(s, '='))) { ok = 0; break; }
        *eq = 0; s = trim(s); e = eq + 1;
        for (;;) {
            char *t = e; while (isspace((unsigned char)*t)) t++;
            if (!*t) break;
            if (n == MAXLEN || !parsenum(t, &e, &v) || v > 0xFFFF || (*e && !isspace((unsigned char)*e))) { ok = 0; break; }
            vals[n++] = (uint16_t)v;
        }
        if (ok && (k = key_find(h, s)) >= 0) {
            if (n != h->keys[k].len) ok = 0;
            else { memcpy(kv[k], vals, n * 2); kp[k] = 1; }
        }
    }
    fclose(f);
    return ok;
}
static int getattr(const char *tag, const char *end, const char *name, char *out, size_t n)
{
    size_t l = strlen(name);
    for (const char *p = tag; p + l < end; p++) {
        if (!isspace((unsigned char)p[-1]) || strncmp(p, name, l)) continue;
        const char *q = p + l; while (isspace((unsigned char)*q)) q++;
        if (*q++ != '=') continue;
        while (isspace((unsigned char)*q)) q++;
        char quote = *q++; const char *e = strchr(q, quote);
        if ((quote != '"' && quote != '\'') || !e || e > end || (size_t)(e - q) >= n) return 0;
        memcpy(out, q, e - q); out[e - q] = 0;
        return 1;
    }
    return 0;
}
/* <csdb><key name= id= offset= length= [default=]/>...</csdb>; offset/length fall back on the name */
static int load_xml(const char *path, ukey_t *keys, int *nkeys)
{
    FILE *f = fopen(path, "r"); static char buf[1 << 20]; size_t len; char *p;
    if (!f) return 0;
    len = fread(buf, 1, sizeof buf - 1, f); buf[len] = 0; fclose(f);
    for (p = buf; (p = strchr(p, '<')) && (p[1] == '?' || p[1] == '!'); p++) ;
    if (!p || strncmp(p, "<csdb", 5) || (p[5] != '>' && !isspace((unsigned char)p[5])) || !strstr(p, "</csdb>")) return 0;
    *nkeys = 0;
    while ((p = strstr(p + 1, "<key")) && *nkeys < MAXKEYS) {
        if (!isspace((unsigned char)p[4]) && p[4] != '/') continue;
        char *end = strchr(p, '>'), v[64]; unsigned long n; char *e; int id, o, l;
        ukey_t *k = &keys[*nkeys];
        if (!end || !getattr(p + 4, end, "name", k->name, sizeof k->name)) return 0;
        int byName = sscanf(k->name, "key_id_%d_offset_%d_length_%d", &id, &o, &l) == 3;
        k->off = getattr(p + 4, end, "offset", v, sizeof v) && parsenum(v, &e, &n) ? (int)n : byName ? o : -1;
        k->len = getattr(p + 4, end, "length", v, sizeof v) && parsenum(v, &e, &n) ? (int)n : byName ? l : -1;
        k->def = getattr(p + 4, end, "default", v, sizeof v) && parsenum(v, &e, &n) ? (uint16_t)n : 0;
        if (k->off < 0 || k->len < 1 || k->len > MAXLEN) return 0;
        (*nkeys)++;
    }
    return *nkeys > 0;
}
static int load_fw(const char *path, fw_t *fw)
{
    FILE *f = fopen(path, "r"); char line[512];
    if (!f) return 0;
    snprintf(fw->info, sizeof fw->info, "bdk_ptest_standin"); fw->id = 1; fw->csver = 5; fw->api = 0x00010001;
    while (fgets(line, sizeof line, f)) {
        char *s = trim(line), *e; unsigned long v;
        if (!strncmp(s, "build_info=", 11)) snprintf(fw->info, sizeof fw->info, "%s", s + 11);
        else if (!strncmp(s, "build_id=", 9) && parsenum(s + 9, &e, &v)) fw->id = v;
        else if (!strncmp(s, "cs_version=", 11) && parsenum(s + 11, &e, &v)) fw->csver = v;
        else if (!strncmp(s, "api_version=", 12) && parsenum(s + 12, &e, &v)) fw->api = v;
    }
    fclose(f);
    return 1;
}

/* ---------- sections and keys ---------- */
static int sec_ok(img_t *im, unsigned s) { return s < NWORDS && s % 0x80 == 0 && im->p[s] && im->w[s] == 0xC5DB; }
static int active(uet_t *h, img_t *im) { return sec_ok(im, h->otau / 2) ? (int)h->otau / 2 : sec_ok(im, 0) ? 0 : -1; }
static int first_sec(img_t *im) { for (unsigned s = 0; s < NWORDS; s += 0x80) if (sec_ok(im, s)) return s; return -1; }
static void img_key(uet_t *h, img_t *im, int s, int k, uint16_t *v, int set)
{
    ukey_t *key = &h->keys[k];
    for (int i = 0; i < key->len; i++) {
        unsigned a = s + im->w[s + 2] + key->off + i;
        if (a >= NWORDS) continue;
        if (set) { im->w[a] = v[i]; im->p[a] = 1; } else v[i] = im->p[a] ? im->w[a] : key->def;
    }
}
static void keys_io(uet_t *h, img_t *im, int s, uint16_t kv[][MAXLEN], uint8_t *kp, int set)
{
    for (int k = 0; k < h->nkeys; k++)
        if (!set) { img_key(h, im, s, k, kv[k], 0); kp[k] = 1; } else if (kp[k]) img_key(h, im, s, k, kv[k], 1);
}
static void custom_area(uet_t *h, img_t *im, int s, unsigned *start, unsigned *size)
{
    uint16_t v[MAXLEN] = {0}; int k = key_find(h, "nvm_size");
    *start = s + (im->p[s + 4] && im->w[s + 4] ? im->w[s + 4] : 0x40);
    if (k >= 0) img_key(h, im, s, k, v, 0);
    *size = v[0];
}
static void copy_range(img_t *d, img_t *src, unsigned a, unsigned n)
{
    for (unsigned i = a; i < a + n && i < NWORDS; i++) if (src->p[i]) { d->w[i] = src->w[i]; d->p[i] = 1; }
}
/* CS words of every section: header, key area, custom area */
static void copy_cs(uet_t *h, img_t *d, img_t *src)
{
    for (unsigned s = 0; s < NWORDS; s += 0x80) {
        unsigned c, n;
        if (!sec_ok(src, s)) continue;
        custom_area(h, src, s, &c, &n);
        copy_range(d, src, s, 5);
        copy_range(d, src, s + src->w[s + 2], src->w[s + 3]);
        copy_range(d, src, c, n);
    }
}
static img_t *chip_nvm(int chip, int type)
{
    img_t **pp = &chips[chip][type - 1];
    if (!*pp) {   /* a healthy chip starts with the read1.xuv words and an empty custom area */
        static const uint16_t hdr[] = { 0xC5DB, 5, 0x1F, 0x0F, 0x40 };
        *pp = calloc(1, sizeof(img_t));
        for (int a = 0; a < 0x60; a++) { (*pp)->p[a] = a < 0x2E || a >= 0x40; }
        memcpy((*pp)->w, hdr, sizeof hdr);
        (*pp)->w[0x1F] = 0x20; (*pp)->w[0x20] = 32;
    }
    return *pp;
}
static img_t *cache_img(uet_t *h)
{
    if (!h->img) h->img = malloc(sizeof(img_t));
    return h->img;
}
/* loads a .keyr/.xuv/.img into tmp structures; returns C_KEYR, C_IMAGE, 0 failure (error set) */
static int load_any(uet_t *h, const char *path, img_t *im, uint16_t kv[][MAXLEN], uint8_t *kp, int *ver)
{
    if (hasext(path, "keyr")) return load_keyr(h, path, kv, kp, ver) ? C_KEYR : seterr(h, 0, "Cannot read key file %s", path);
    if (!hasext(path, "xuv") && !hasext(path, "img")) return seterr(h, 0, "Unsupported file type %s", path);
    if (!load_image(path, hasext(path, "img"), im)) return seterr(h, 0, "Cannot read image file %s", path);
    return active(h, im) >= 0 || first_sec(im) >= 0 ? C_IMAGE : seterr(h, 0, "No CS section in %s", path);
}

/* ---------- open / info ---------- */
int uetGetVersion(uint8_t *vl, uint8_t *vh, uint8_t *build, uint8_t *flags)
{
    *vl = 0; *vh = 1; *build = 0; *flags = 0;
    return 0;
}
int uetGetTransports(uint16_t *maxLen, char *ports, char *trans, uint16_t *count)
{
    char p[512] = "", t[1024] = "";
    for (int i = 0; i < NCHIPS; i++) {
        sprintf(p + strlen(p), "%sUSB SPI %d", i ? "," : "", i);
        sprintf(t + strlen(t), "%sSPITRANS=USB SPIPORT=%d", i ? "," : "", i);
    }
    if (strlen(t) + 1 > *maxLen) { *maxLen = strlen(t) + 1; *count = 0; return -10; }
    strcpy(ports, p); strcpy(trans, t); *count = NCHIPS;
    return 0;
}
int uetOpen(const char *trans, const char *xml, void **out)
{
    char path[1024]; const char *q; int rc = 0;
    if (!out) return -10;
    uet_t *h = calloc(1, sizeof *h);
    pthread_mutex_lock(&mu);
    reg = realloc(reg, (nreg + 1) * sizeof *reg); reg[nreg] = h; *out = (void *)(uintptr_t)(HBASE + nreg++);
    memcpy(h->keys, builtin, sizeof builtin); h->nkeys = 4; h->kver = -1;
    if (trans && *trans && (!strcasestr(trans, "SPITRANS=USB") || !(q = strcasestr(trans, "SPIPORT="))
                            || (h->chip = atoi(q + 8)) < 0 || h->chip >= NCHIPS))
        rc = seterr(h, -1, "Unknown transport '%s'", trans);
    else if (xml && *xml && (!hasext(fixpath(xml, path), "xml") || !load_xml(path, h->keys, &h->nkeys)))
        rc = seterr(h, -40, "Cannot load CS database %s", path);
    h->failed = rc != 0;
    pthread_mutex_unlock(&mu);
    return rc;
}
int uetClose(void *hh)
{
    uet_t *h; int rc = 0;
    if (!hh) return 0;
    pthread_mutex_lock(&mu);
    if (!(h = lookup(hh))) rc = -41;
    else { free(h->img); free(h); reg[(uintptr_t)hh - HBASE] = NULL; }
    pthread_mutex_unlock(&mu);
    return rc;
}
const char *uetGetLastError(void *hh)
{
    pthread_mutex_lock(&mu);
    uet_t *h = lookup(hh);
    pthread_mutex_unlock(&mu);
    return h ? h->err : gerr;
}
int uetGetChipId(void *hh, uint16_t *id) { ENTER *id = 0x412B; LEAVE }

/* ---------- CS cache ---------- */
int uetCsCacheReadFromChip(void *hh, uint8_t type, uint8_t csOnly)
{
    ENTER
    CHKTYPE(type);
    if (csOnly > 1) FAIL(-10, "Invalid CS-only flag %d", csOnly);
    img_t *chip = chip_nvm(h->chip, type), *im = cache_img(h);
    if (active(h, chip) < 0) FAIL(-40, "No CS section on the chip");
    if (csOnly) { memset(im, 0, sizeof *im); copy_cs(h, im, chip); } else memcpy(im, chip, sizeof *im);
    h->ctype = C_IMAGE; h->csonly = csOnly;
    LEAVE
}
int uetCsCacheWriteToChip(void *hh, uint8_t type, uint8_t csOnly)
{
    ENTER
    CHKTYPE(type);
    if (csOnly > 1) FAIL(-10, "Invalid CS-only flag %d", csOnly);
    if (h->ctype == C_EMPTY) FAIL(-6, "CS cache is empty");
    img_t *chip = chip_nvm(h->chip, type);
    if (!csOnly) {
        if (h->ctype != C_IMAGE || h->csonly) FAIL(-40, "A full chip write needs a full image in the cache");
        memcpy(chip, h->img, sizeof *chip);
    } else if (h->ctype == C_IMAGE) copy_cs(h, chip, h->img);
    else {
        int s = active(h, chip);
        if (s < 0) FAIL(-40, "No CS section on the chip");
        keys_io(h, chip, s, h->kv, h->kp, 1);
    }
    LEAVE
}
int uetCsCacheReadFromFile(void *hh, const char *file)
{
    static img_t im; static uint16_t kv[MAXKEYS][MAXLEN]; static uint8_t kp[MAXKEYS];
    char path[1024]; int ver, t;
    ENTER
    if (!(t = load_any(h, fixpath(file, path), &im, kv, kp, &ver))) { rc = -40; goto out; }
    if (t == C_KEYR) { memcpy(h->kv, kv, sizeof kv); memcpy(h->kp, kp, sizeof kp); h->kver = ver; h->ctype = C_KEYR; }
    else { memcpy(cache_img(h), &im, sizeof im); h->ctype = C_IMAGE; h->csonly = 0; }
    LEAVE
}
static void put_key(FILE *f, const char *name, uint16_t *v, int n)
{
    fprintf(f, "%s =", name);
    for (int i = 0; i < n; i++) fprintf(f, " 0x%04X", v[i]);
    fputc('\n', f);
}
int uetCsCacheWriteToFile(void *hh, const char *file)
{
    char path[1024]; struct stat st; FILE *f; int keyr, s;
    ENTER
    if (h->ctype == C_EMPTY) FAIL(-6, "CS cache is empty");
    keyr = hasext(fixpath(file, path), "keyr");
    if (!keyr && !hasext(path, "xuv") && !hasext(path, "img")) FAIL(-40, "Unsupported file type %s", path);
    if (!keyr && (h->ctype != C_IMAGE || h->csonly)) FAIL(-40, "The cache holds no full image to write to %s", path);
    if (!stat(path, &st) && !(st.st_mode & 0222)) FAIL(-40, "File %s is read-only", path);
    if (!(f = fopen(path, "w"))) FAIL(-40, "Cannot create %s", path);
    if (!keyr) {
        for (unsigned a = 0; a < NWORDS; a++)
            if (h->img->p[a]) fprintf(f, "@%06X %04X\n", hasext(path, "img") ? a * 2 : a, h->img->w[a]);
    } else if (h->ctype == C_IMAGE && (s = active(h, h->img)) >= 0) {
        uint16_t v[MAXLEN];
        fprintf(f, "!version %u\n", h->img->w[s + 1]);
        for (int k = 0; k < h->nkeys; k++) { img_key(h, h->img, s, k, v, 0); put_key(f, h->keys[k].name, v, h->keys[k].len); }
    } else if (h->ctype == C_KEYR) {
        if (h->kver >= 0) fprintf(f, "!version %d\n", h->kver);
        for (int k = 0; k < h->nkeys; k++) if (h->kp[k]) put_key(f, h->keys[k].name, h->kv[k], h->keys[k].len);
    }
    fclose(f);
    LEAVE
}
static int item(void *hh, const char *key, uint16_t *data, uint16_t *len, int set)
{
    int k, s;
    ENTER
    if (h->ctype == C_EMPTY) FAIL(-6, "CS cache is empty");
    if ((k = key_find(h, key ? key : "")) < 0) FAIL(-10, "Unknown key %s", key ? key : "");
    if (set ? *len != h->keys[k].len : *len < h->keys[k].len) {
        *len = h->keys[k].len;
        FAIL(-10, "Key %s has length %d", key, h->keys[k].len);
    }
    *len = h->keys[k].len;
    if (h->ctype == C_KEYR) {
        if (set) { memcpy(h->kv[k], data, *len * 2); h->kp[k] = 1; }
        else for (int i = 0; i < *len; i++) data[i] = h->kp[k] ? h->kv[k][i] : h->keys[k].def;
    } else if ((s = active(h, h->img)) < 0) FAIL(-40, "No CS section in the cache");
    else img_key(h, h->img, s, k, data, set);
    LEAVE
}
int uetCsCacheReadItem(void *hh, const char *key, uint16_t *data, uint16_t *len) { return item(hh, key, data, len, 0); }
int uetCsCacheWriteItem(void *hh, const char *key, uint16_t *data, uint16_t *len) { return item(hh, key, data, len, 1); }
int uetCsCacheGetVersion(void *hh, uint16_t *ver)
{
    int s;
    ENTER
    if (h->ctype == C_EMPTY) FAIL(-6, "CS cache is empty");
    *ver = h->ctype == C_KEYR ? (h->kver < 0 ? 0 : h->kver) : (s = active(h, h->img)) >= 0 ? h->img->w[s + 1] : 0;
    LEAVE
}
int uetCsCacheFileMerge(void *hh, const char *file, uint8_t type)
{
    static img_t im; static uint16_t kv[MAXKEYS][MAXLEN], old[MAXKEYS][MAXLEN]; static uint8_t kp[MAXKEYS], oldp[MAXKEYS];
    char path[1024]; int ver, t, s;
    ENTER
    if (type > 1) FAIL(-10, "Invalid merge type %d", type);
    if (type == 1 && hasext(fixpath(file, path), "keyr")) FAIL(-10, "A key file cannot be merged as firmware");
    if (h->ctype == C_EMPTY) FAIL(-6, "CS cache is empty");
    if (!(t = load_any(h, fixpath(file, path), &im, kv, kp, &ver))) { rc = -40; goto out; }
    if (type == 0) {   /* the keys the file sets overwrite the cache's */
        if (t == C_IMAGE) keys_io(h, &im, first_sec(&im), kv, kp, 0);
        if (h->ctype == C_KEYR)
            for (int k = 0; k < h->nkeys; k++) { if (kp[k]) { memcpy(h->kv[k], kv[k], sizeof kv[k]); h->kp[k] = 1; } }
        else if ((s = active(h, h->img)) < 0) FAIL(-40, "No CS section in the cache");
        else keys_io(h, h->img, s, kv, kp, 1);
    } else {           /* the file image becomes the cache, with the old keys written back */
        if (h->ctype == C_KEYR) { memcpy(old, h->kv, sizeof old); memcpy(oldp, h->kp, sizeof oldp); }
        else if ((s = active(h, h->img)) >= 0) keys_io(h, h->img, s, old, oldp, 0);
        else memset(oldp, 0, sizeof oldp);
        memcpy(cache_img(h), &im, sizeof im); h->ctype = C_IMAGE; h->csonly = 0;
        if ((s = active(h, h->img)) >= 0) keys_io(h, h->img, s, old, oldp, 1);
    }
    LEAVE
}
int uetCsCacheOtauApp(void *hh, uint16_t ver, uint16_t offBytes)
{
    ENTER
    if (offBytes & 1) FAIL(-10, "Odd OTAU offset 0x%X", offBytes);
    if (ver > 7) FAIL(-10, "Invalid OTAU version %d", ver);
    unsigned off = offBytes ? offBytes : ver == 0 ? 0 : ver <= 5 ? 0x3D00 : 0x4800;
    if (h->ctype == C_IMAGE && !sec_ok(h->img, off / 2)) FAIL(-40, "No CS section at offset 0x%X", off);
    h->otau = off;
    LEAVE
}

/* ---------- NVM ---------- */
#define UNL(t, a) (h->unl[(t) - 1][(a) / 8] & (1 << ((a) % 8)))
int uetNvmUnlock(void *hh, uint8_t type, uint32_t start, uint32_t end)
{
    ENTER
    CHKTYPE(type);
    if (start > end || end >= NWORDS) FAIL(-10, "Invalid NVM range 0x%X-0x%X", start, end);
    for (uint32_t a = start; a <= end; a++) h->unl[type - 1][a / 8] |= 1 << (a % 8);
    LEAVE
}
int uetNvmWrite(void *hh, uint8_t type, uint32_t addr, const uint16_t *data, uint16_t len)
{
    ENTER
    CHKTYPE(type);
    for (uint32_t a = addr; a < addr + len; a++) if (a >= NWORDS || !UNL(type, a)) FAIL(-6, "NVM word 0x%X is not unlocked", a);
    img_t *chip = chip_nvm(h->chip, type);
    for (uint32_t i = 0; i < len; i++) { chip->w[addr + i] = data[i]; chip->p[addr + i] = 1; }
    LEAVE
}
int uetNvmRead(void *hh, uint8_t type, uint32_t addr, uint16_t *data, uint16_t len)
{
    ENTER
    CHKTYPE(type);
    if (addr + len > NWORDS) FAIL(-10, "Invalid NVM range");
    img_t *chip = chip_nvm(h->chip, type);
    for (uint32_t i = 0; i < len; i++) data[i] = chip->p[addr + i] ? chip->w[addr + i] : 0xFFFF;
    LEAVE
}
static int custom(void *hh, uint8_t type, uint16_t sub, uint16_t *data, uint16_t len, int set)
{
    unsigned c, n, any = 0; int s;
    ENTER
    CHKTYPE(type);
    if (h->ctype != C_IMAGE || (s = active(h, h->img)) < 0) FAIL(-6, "No CS image in the cache");
    custom_area(h, h->img, s, &c, &n);
    if (sub + len > n || c + n > NWORDS) FAIL(-10, "Custom NVM range %u+%u exceeds %u words", sub, len, n);
    img_t *chip = chip_nvm(h->chip, type), *im = h->img;
    if (set) {
        for (unsigned i = 0; i < len; i++) { im->w[c + sub + i] = chip->w[c + sub + i] = data[i]; im->p[c + sub + i] = chip->p[c + sub + i] = 1; }
    } else {
        for (unsigned i = 0; i < n; i++) any |= im->p[c + i];
        if (!any) FAIL(-24, "The custom NVM area is empty");
        for (unsigned i = 0; i < len; i++) data[i] = im->p[c + sub + i] ? im->w[c + sub + i] : 0xFFFF;
    }
    LEAVE
}
int uetNvmCustomRead(void *hh, uint8_t type, uint16_t sub, uint16_t *data, uint16_t len) { return custom(hh, type, sub, data, len, 0); }
int uetNvmCustomWrite(void *hh, uint8_t type, uint16_t sub, uint16_t *data, uint16_t len) { return custom(hh, type, sub, data, len, 1); }
int uetNvmSetSFlashPios(void *hh, uint8_t sclk, uint8_t miso, uint8_t pio3) { ENTER LEAVE }

/* ---------- ptest firmware (app) ---------- */
static int fw_get(uet_t *h, const char *file, fw_t *fw)
{
    char path[1024];
    if (!file || !*file) {
        if (!h->fwLoaded) return seterr(h, -6, "No ptest firmware loaded");
        *fw = h->fw;
        return 0;
    }
    return load_fw(fixpath(file, path), fw) ? 0 : seterr(h, -40, "Cannot read firmware file %s", path);
}
int uetGetPtFwBuildInfo(void *hh, const char *file, uint16_t *len, char *buf)
{
    fw_t fw;
    ENTER
    if ((rc = fw_get(h, file, &fw))) goto out;
    if (strlen(fw.info) + 1 > *len) { *len = strlen(fw.info) + 1; FAIL(-10, "Buffer too small"); }
    strcpy(buf, fw.info); *len = strlen(fw.info) + 1;
    LEAVE
}
int uetGetPtFwBuildId(void *hh, const char *file, uint16_t *id) { fw_t fw; ENTER if (!(rc = fw_get(h, file, &fw))) *id = fw.id; LEAVE }
int uetGetPtFwCsVersion(void *hh, const char *file, uint16_t *ver) { fw_t fw; ENTER if (!(rc = fw_get(h, file, &fw))) *ver = fw.csver; LEAVE }
int uetGetPtFwApiVersion(void *hh, uint32_t *ver) { ENTER if (!h->fwLoaded) FAIL(-6, "No ptest firmware loaded"); *ver = h->fw.api; LEAVE }
int uetLoadPtFirmware(void *hh, const char *file, uint8_t rtsWakeup)
{
    ENTER
    if (!file || !*file) FAIL(-40, "No firmware file given");
    if (!(rc = fw_get(h, file, &h->fw))) h->fwLoaded = 1;
    LEAVE
}

/* ---------- radio and I/O (app) ---------- */
static long now_ms(void) { struct timespec t; clock_gettime(CLOCK_MONOTONIC, &t); return t.tv_sec * 1000L + t.tv_nsec / 1000000; }
int uetRadCwStart(void *hh, uint8_t ch, uint16_t freq)
{
    ENTER
    if (ch > 39 || (freq && (freq < 2400 || freq > 2500))) FAIL(-10, "Invalid channel or frequency");
    LEAVE
}
int uetRadStop(void *hh) { ENTER h->txNum = 0; h->rxStart = 0; LEAVE }
int uetRadSetXtalTrim(void *hh, uint16_t trim) { ENTER if (trim > 63) FAIL(-10, "Invalid trim %d", trim); LEAVE }
int uetRadTxSetPowerLevel(void *hh, uint8_t lvl) { ENTER if (lvl > 7) FAIL(-10, "Invalid power level %d", lvl); LEAVE }
int uetRadTxStart(void *hh, uint8_t ch, uint8_t pktLen, uint8_t payload, uint16_t num)
{
    ENTER
    if (ch > 39 || pktLen > 37 || payload > 7) FAIL(-10, "Invalid transmit parameters");
    h->txStart = now_ms(); h->txNum = num;
    LEAVE
}
int uetRadTxGetPkts(void *hh, uint16_t *left)
{
    ENTER
    long sent = (now_ms() - h->txStart) * 8 / 5;   /* about 1600 packets a second */
    *left = sent >= (long)h->txNum ? 0 : h->txNum - sent;
    LEAVE
}
int uetRadRxStart(void *hh, uint8_t ch) { ENTER if (ch > 39) FAIL(-10, "Invalid channel %d", ch); h->rxStart = now_ms(); LEAVE }
int uetRadRxGetPkts(void *hh, uint16_t *pkts)
{
    ENTER
    long n = h->rxStart ? (now_ms() - h->rxStart) / 10 : 0;   /* about 100 packets a second */
    *pkts = n > 0xFFFF ? 0xFFFF : n;
    LEAVE
}
int uetRadRxGetResults(void *hh, uint16_t *pkts, int16_t *rssi, int32_t *vsample)
{
    int r = uetRadRxGetPkts(hh, pkts);
    if (!r) { *rssi = -60; *vsample = 0; }
    return r;
}
int uetPioAssign(void *hh, uint32_t mask, uint32_t dir) { ENTER h->pioDir = (h->pioDir & ~mask) | (dir & mask); LEAVE }
int uetPioSet(void *hh, uint32_t mask, uint32_t state)
{
    ENTER
    if (mask & ~h->pioDir) FAIL(-10, "PIOs 0x%08X are not outputs", mask & ~h->pioDir);
    h->pioState = (h->pioState & ~mask) | (state & mask);
    LEAVE
}
int uetPioGet(void *hh, uint32_t *dir, uint32_t *state) { ENTER *dir = h->pioDir; *state = h->pioState; LEAVE }
int uetAioSet(void *hh, uint8_t aio, uint16_t mv) { ENTER if (aio > 3) FAIL(-10, "Invalid AIO %d", aio); h->aio[aio] = mv; LEAVE }
int uetAioGet(void *hh, uint8_t aio, uint16_t *mv) { ENTER if (aio > 3) FAIL(-10, "Invalid AIO %d", aio); *mv = h->aio[aio]; LEAVE }
int uetLedSet(void *hh, uint32_t mask, uint8_t mode, uint16_t interval, uint8_t brightness)
{
    ENTER
    if (brightness > 100) FAIL(-10, "Invalid brightness %d", brightness);
    LEAVE
}
int uetUartLbTest(void *hh, const char *port, uint32_t baud) { ENTER LEAVE }
