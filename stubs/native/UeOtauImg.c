/* Stand-in for the native OTAU upgrade-image library (UeOtauImg.dll) that UeOtauImgClr
 * wraps. It keeps each image object in memory: the supported OTAU versions and their application
 * offsets, Initialise checking the version and the section offsets, AddSharedDataSection writing
 * the shared data section into the image, and the reason the last call failed. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>

#define MIN_VER 1
#define MAX_VER 7
#define SDATA_ITEMS 3   /* current app id, device name, auth key */

typedef struct {
    uint16_t dataOffset;
    uint16_t *image;            /* words 0 .. appOffset-1: everything below the application */
    char lastError[160];
} CUeOtauImg;

/* Application offset in words: versions 1-5 start it at byte 0x3D00, versions 6-7 at 0x4800. */
static uint16_t AppOffsetWords(uint16_t ver) { return ver <= 5 ? 0x3D00 / 2 : 0x4800 / 2; }

static uint8_t Fail(CUeOtauImg *img, const char *fmt, ...)
{
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(img->lastError, sizeof img->lastError, fmt, ap);
    va_end(ap);
    return 0;
}

uint16_t UeOtauImg_GetMaxDranebexOtauVersion(void) { return MAX_VER; }
uint16_t UeOtauImg_GetMinDranebexOtauVersion(void) { return MIN_VER; }

uint8_t UeOtauImg_GetDranebexOtauOffsets(uint16_t ver, uint16_t *appOffsetBytes, uint16_t *appOffsetDranebex)
{
    if (ver < MIN_VER || ver > MAX_VER) return 0;
    *appOffsetDranebex = AppOffsetWords(ver);
    *appOffsetBytes = AppOffsetWords(ver) * 2;
    return 1;
}

CUeOtauImg *UeOtauImg_Create(void) { return calloc(1, sizeof(CUeOtauImg)); }

void UeOtauImg_Delete(CUeOtauImg *img)
{
    if (img) free(img->image);
    free(img);
}

uint8_t UeOtauImg_Initialise(CUeOtauImg *img, uint16_t ver, uint16_t dataOffset, uint16_t appOffset)
{
    free(img->image);
    img->image = NULL;
    if (ver < MIN_VER || ver > MAX_VER)
        return Fail(img, "DRANEBEX OTAU version %u is not supported (supported: %u to %u)", ver, MIN_VER, MAX_VER);
    if (appOffset != AppOffsetWords(ver))
        return Fail(img, "Application offset 0x%X words does not match DRANEBEX OTAU version %u (0x%X words)", appOffset, ver, AppOffsetWords(ver));
    if (dataOffset == 0 || dataOffset + 2 + SDATA_ITEMS > appOffset)
        return Fail(img, "Shared data offset 0x%X words must lie between 0 and the application offset 0x%X words", dataOffset, appOffset);
    img->image = calloc(appOffset, sizeof(uint16_t));
    img->dataOffset = dataOffset;
    return 1;
}

uint8_t UeOtauImg_AddSharedDataSection(CUeOtauImg *img)
{
    uint16_t *s;
    if (!img->image)
        return Fail(img, "Image not initialised: call Initialise before AddSharedDataSection");
    s = img->image + img->dataOffset;
    s[0] = 0x5D47;              /* section marker */
    s[1] = SDATA_ITEMS;
    s[2] = 1;                   /* current application id (default 1) */
    return 1;
}

const char *UeOtauImg_GetLastError(const CUeOtauImg *img) { return img->lastError; }
