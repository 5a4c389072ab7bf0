/*
 * Stand-in for SidsWrapper.dll, the native MrSID reader that MapSuiteGeoRasterPPC (005) calls
 * through DllImport("SidsWrapper.dll"). The real decoder can't be had; this one reads a ".sid"
 * file that holds a binary PPM image (P6): "P6", width, height and maxval (1..255) as ASCII
 * numbers split by whitespace ('#' starts a comment line), one whitespace byte, then width *
 * height * 3 bytes R, G, B, row by row from the top.
 *
 * GetBitmap returns what Image.FromHbitmap takes under mono: a libgdiplus GpBitmap (libgdiplus is
 * opened at run time, the same copy that System.Drawing uses). The bitmap is the caller's, who
 * deletes it with coredll's DeleteObject (see stubs/coredll).
 *
 * Levels as 005 uses them: level <= 0 reduces the image by 2^-level (a pixel of the level is the
 * mean of its 2^-level square), level > 0 enlarges it by 2^(level-1). x and y are in the pixel
 * space of the level; pixels of the region outside the image are transparent. At a level above 1
 * the caller reads width * 2^(level-1) by height * 2^(level-1) pixels, so that is the size made.
 */
#include <dlfcn.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define PIXEL_FORMAT_32BPP_ARGB 0x0026200A
#define IMAGE_LOCK_MODE_WRITE 2

typedef struct
{
    unsigned int width;
    unsigned int height;
    int stride;
    int pixel_format;
    unsigned char *scan0;
    uintptr_t reserved;
    char rest[128]; /* libgdiplus may use a longer record than GDI+'s BitmapData */
} BitmapData;

typedef struct
{
    int x, y, width, height;
} GpRect;

typedef struct
{
    uint32_t version;
    void *debug_callback;
    int suppress_background_thread;
    int suppress_external_codecs;
} StartupInput;

typedef struct
{
    int loaded;
    int width;
    int height;
    unsigned char *rgb;
} SidsReader;

static int (*pGdiplusStartup)(uintptr_t *, const StartupInput *, void *);
static int (*pGdipCreateBitmapFromScan0)(int, int, int, int, unsigned char *, void **);
static int (*pGdipBitmapLockBits)(void *, const GpRect *, unsigned int, int, BitmapData *);
static int (*pGdipBitmapUnlockBits)(void *, BitmapData *);
static int (*pGdipDisposeImage)(void *);

static int LoadGdiplus(void)
{
    void *lib;
    uintptr_t token;
    StartupInput input = { 1, NULL, 0, 0 };
    void *output[2];

    if (pGdipDisposeImage != NULL)
    {
        return 1;
    }

    lib = dlopen("libgdiplus.so.0", RTLD_NOW);
    if (lib == NULL)
    {
        return 0;
    }

    *(void **)&pGdiplusStartup = dlsym(lib, "GdiplusStartup");
    *(void **)&pGdipCreateBitmapFromScan0 = dlsym(lib, "GdipCreateBitmapFromScan0");
    *(void **)&pGdipBitmapLockBits = dlsym(lib, "GdipBitmapLockBits");
    *(void **)&pGdipBitmapUnlockBits = dlsym(lib, "GdipBitmapUnlockBits");
    if (!pGdiplusStartup || !pGdipCreateBitmapFromScan0 || !pGdipBitmapLockBits || !pGdipBitmapUnlockBits)
    {
        return 0;
    }

    /* System.Drawing may not have started libgdiplus yet; a second start is harmless. */
    pGdiplusStartup(&token, &input, output);
    *(void **)&pGdipDisposeImage = dlsym(lib, "GdipDisposeImage");
    return pGdipDisposeImage != NULL;
}

static void FreeImage(SidsReader *reader)
{
    free(reader->rgb);
    reader->rgb = NULL;
    reader->loaded = 0;
    reader->width = 0;
    reader->height = 0;
}

/* Reads one header number, skipping whitespace and comment lines; -1 when there is none. */
static long ReadNumber(FILE *file)
{
    int c;
    long value = 0;

    do
    {
        c = fgetc(file);
        if (c == '#')
        {
            while (c != '\n' && c != EOF)
            {
                c = fgetc(file);
            }
        }
    } while (c == ' ' || c == '\t' || c == '\r' || c == '\n');

    if (c < '0' || c > '9')
    {
        return -1;
    }
    while (c >= '0' && c <= '9' && value < 1000000)
    {
        value = value * 10 + (c - '0');
        c = fgetc(file);
    }
    /* the single whitespace byte after the number is consumed here */
    return (c == ' ' || c == '\t' || c == '\r' || c == '\n') ? value : -1;
}

void *SidsReaderCreate(void)
{
    return calloc(1, sizeof(SidsReader));
}

void SidsReaderDestroy(void *handle)
{
    SidsReader *reader = handle;

    if (reader == NULL)
    {
        return;
    }
    FreeImage(reader);
    free(reader);
}

int LoadFile(void *handle, const char *fileName)
{
    SidsReader *reader = handle;
    FILE *file;
    long width, height, maxval, i;
    size_t size;

    if (reader == NULL || fileName == NULL)
    {
        return 0;
    }
    FreeImage(reader);

    file = fopen(fileName, "rb");
    if (file == NULL)
    {
        return 0;
    }
    if (fgetc(file) != 'P' || fgetc(file) != '6')
    {
        fclose(file);
        return 0;
    }
    width = ReadNumber(file);
    height = ReadNumber(file);
    maxval = ReadNumber(file);
    if (width <= 0 || height <= 0 || maxval <= 0 || maxval > 255)
    {
        fclose(file);
        return 0;
    }

    size = (size_t)width * (size_t)height * 3;
    reader->rgb = malloc(size);
    if (reader->rgb == NULL || fread(reader->rgb, 1, size, file) != size)
    {
        fclose(file);
        free(reader->rgb);
        reader->rgb = NULL;
        return 0;
    }
    fclose(file);

    if (maxval != 255)
    {
        for (i = 0; i < (long)size; i++)
        {
            reader->rgb[i] = (unsigned char)(reader->rgb[i] * 255 / maxval);
        }
    }
    reader->width = (int)width;
    reader->height = (int)height;
    reader->loaded = 1;
    return 1;
}

int IsFileLoaded(void *handle)
{
    SidsReader *reader = handle;

    return reader != NULL && reader->loaded;
}

int GetWidth(void *handle)
{
    SidsReader *reader = handle;

    return IsFileLoaded(reader) ? reader->width : 0;
}

int GetHeight(void *handle)
{
    SidsReader *reader = handle;

    return IsFileLoaded(reader) ? reader->height : 0;
}

/* First image pixel of level pixel p and the count of image pixels it covers (on one axis). */
static void SourceSpan(long long p, int level, int size, long long *first, long long *count)
{
    long long factor;

    if (level <= 0)
    {
        factor = 1LL << -level;
        *first = p * factor;
        *count = factor;
    }
    else
    {
        factor = 1LL << (level - 1);
        *first = (p >= 0 ? p : p - factor + 1) / factor;
        *count = 1;
    }
    if (*first < 0)
    {
        *count += *first;
        *first = 0;
    }
    if (*first + *count > size)
    {
        *count = size - *first;
    }
}

void *GetBitmap(void *handle, int x, int y, int width, int height, int level)
{
    SidsReader *reader = handle;
    BitmapData data;
    GpRect rect;
    void *bitmap = NULL;
    int i, j;

    if (!IsFileLoaded(reader) || width <= 0 || height <= 0 || !LoadGdiplus())
    {
        return NULL;
    }
    if (level < -30)
    {
        level = -30;
    }
    if (level > 31)
    {
        level = 31;
    }
    if (level > 1)
    {
        long long factor = 1LL << (level - 1);

        if ((long long)width * factor > INT_MAX || (long long)height * factor > INT_MAX)
        {
            return NULL;
        }
        width = (int)(width * factor);
        height = (int)(height * factor);
    }
    rect.x = 0;
    rect.y = 0;
    rect.width = width;
    rect.height = height;

    if (pGdipCreateBitmapFromScan0(width, height, 0, PIXEL_FORMAT_32BPP_ARGB, NULL, &bitmap) != 0)
    {
        return NULL;
    }
    memset(&data, 0, sizeof(data));
    if (pGdipBitmapLockBits(bitmap, &rect, IMAGE_LOCK_MODE_WRITE, PIXEL_FORMAT_32BPP_ARGB, &data) != 0)
    {
        pGdipDisposeImage(bitmap);
        return NULL;
    }

    for (j = 0; j < height; j++)
    {
        long long sy, ny;
        unsigned char *row = data.scan0 + (long)j * data.stride;

        SourceSpan((long long)y + j, level, reader->height, &sy, &ny);
        for (i = 0; i < width; i++)
        {
            long long sx, nx, u, v, sum[3] = { 0, 0, 0 }, n;
            unsigned char *out = row + i * 4;

            SourceSpan((long long)x + i, level, reader->width, &sx, &nx);
            n = nx * ny;
            if (nx <= 0 || ny <= 0)
            {
                out[0] = out[1] = out[2] = out[3] = 0;
                continue;
            }
            for (v = sy; v < sy + ny; v++)
            {
                const unsigned char *in = reader->rgb + ((size_t)v * reader->width + (size_t)sx) * 3;
                for (u = 0; u < nx; u++, in += 3)
                {
                    sum[0] += in[0];
                    sum[1] += in[1];
                    sum[2] += in[2];
                }
            }
            /* 32bpp ARGB lies in memory as B, G, R, A */
            out[0] = (unsigned char)(sum[2] / n);
            out[1] = (unsigned char)(sum[1] / n);
            out[2] = (unsigned char)(sum[0] / n);
            out[3] = 255;
        }
    }
    pGdipBitmapUnlockBits(bitmap, &data);
    return bitmap;
}
