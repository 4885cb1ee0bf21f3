/* Stands in for avifil32.dll on this machine: a small reader of uncompressed AVI files with the
 * functions that cAVIDefs declares, in the parameter layouts declared there. Handles are small
 * numbers, and frames are kept in memory mapped below 2 GiB, because cAVI holds both in Int32. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>

#define AVIERR_BADFORMAT ((int32_t)0x80044066)
#define AVIERR_FILEOPEN ((int32_t)0x8004406D)
#define AVIERR_NODATA ((int32_t)0x8004406F)
#define MAX_HANDLES 64
#define MAX_STREAMS 16

#pragma pack(push, 1)
typedef struct {
    int32_t biSize, biWidth, biHeight;
    int16_t biPlanes, biBitCount;
    int32_t biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

typedef struct {
    uint32_t fccType, fccHandler, dwFlags, dwCaps;
    uint16_t wPriority, wLanguage;
    uint32_t dwScale, dwRate, dwStart, dwLength, dwInitialFrames, dwSuggestedBufferSize, dwQuality,
        dwSampleSize;
    int32_t left, top, right, bottom;
    uint32_t dwEditCount, dwFormatChangeCount;
    uint16_t szName[64];
} AVISTREAM_INFO;

/* The stream header as it is stored in a strh chunk. */
typedef struct {
    uint32_t fccType, fccHandler, dwFlags;
    uint16_t wPriority, wLanguage;
    uint32_t dwInitialFrames, dwScale, dwRate, dwStart, dwLength, dwSuggestedBufferSize, dwQuality,
        dwSampleSize;
    int16_t left, top, right, bottom;
} AVISTREAMHEADER;
#pragma pack(pop)

typedef struct {
    AVISTREAMHEADER head;
    BITMAPINFOHEADER format;
    const unsigned char *data; /* the whole file */
    uint32_t frames, capacity, *offset, *size; /* where each frame chunk's data lies in the file */
} Stream;

typedef struct {
    unsigned char *data;
    uint32_t size, streams;
    Stream stream[MAX_STREAMS];
} File;

typedef struct {
    Stream *stream;
    BITMAPINFOHEADER *dib;
    size_t mapped;
} GetFrame;

/* Handle n of each kind is slot n - 1; 0 is never a handle. */
static File *files[MAX_HANDLES];
static Stream *streams[MAX_HANDLES];
static GetFrame *getframes[MAX_HANDLES];

static int32_t store(void **slots, void *object)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!slots[i]) {
            slots[i] = object;
            return i + 1;
        }
    return 0;
}

static void *find(void **slots, intptr_t handle)
{
    return handle > 0 && handle <= MAX_HANDLES ? slots[handle - 1] : NULL;
}

static uint32_t word(const unsigned char *p)
{
    return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24;
}

/* Walks the chunks between from and to: stream headers and formats in hdrl, frame chunks (##db,
 * ##dc) in movi, and the lists that hold them. */
static void walk(File *f, uint32_t from, uint32_t to)
{
    while (from + 8 <= to) {
        uint32_t size = word(f->data + from + 4), at = from + 8;
        const unsigned char *id = f->data + from;
        uint32_t number = (uint32_t)(id[0] - '0') * 10 + (uint32_t)(id[1] - '0'); /* of ##db, ##dc */
        if (size > to - at)
            break;
        if (!memcmp(id, "LIST", 4) && size >= 4) {
            if (!memcmp(f->data + at, "strl", 4) && f->streams < MAX_STREAMS)
                f->streams++;
            walk(f, at + 4, at + size);
        } else if (!memcmp(id, "strh", 4) && f->streams) {
            memcpy(&f->stream[f->streams - 1].head, f->data + at,
                   size < sizeof(AVISTREAMHEADER) ? size : sizeof(AVISTREAMHEADER));
        } else if (!memcmp(id, "strf", 4) && f->streams) {
            memcpy(&f->stream[f->streams - 1].format, f->data + at,
                   size < sizeof(BITMAPINFOHEADER) ? size : sizeof(BITMAPINFOHEADER));
        } else if (id[2] == 'd' && (id[3] == 'b' || id[3] == 'c') && id[0] >= '0' && id[0] <= '9'
                   && id[1] >= '0' && id[1] <= '9' && number < f->streams) {
            Stream *s = &f->stream[number];
            if (s->frames == s->capacity) {
                s->capacity = s->capacity ? s->capacity * 2 : 64;
                s->offset = realloc(s->offset, s->capacity * sizeof *s->offset);
                s->size = realloc(s->size, s->capacity * sizeof *s->size);
            }
            s->offset[s->frames] = at;
            s->size[s->frames++] = size;
        }
        from = at + size + (size & 1);
    }
}

static void release(File *f)
{
    for (uint32_t i = 0; i < f->streams; i++)
        free(f->stream[i].offset), free(f->stream[i].size);
    free(f->data);
    free(f);
}

int32_t AVIFileOpen(int32_t *ppfile, const char *szFile, int32_t uMode, int32_t pclsidHandler)
{
    (void)uMode, (void)pclsidHandler;
    FILE *in = fopen(szFile, "rb");
    *ppfile = 0;
    if (!in)
        return AVIERR_FILEOPEN;
    File *f = calloc(1, sizeof *f);
    fseek(in, 0, SEEK_END);
    long size = ftell(in);
    rewind(in);
    f->data = malloc(size > 0 ? size : 1);
    f->size = fread(f->data, 1, size > 0 ? size : 0, in);
    fclose(in);
    if (f->size >= 12 && !memcmp(f->data, "RIFF", 4) && !memcmp(f->data + 8, "AVI ", 4))
        walk(f, 12, f->size);
    for (uint32_t i = 0; i < f->streams; i++)
        f->stream[i].data = f->data;
    if (!f->streams || !(*ppfile = store((void **)files, f))) {
        release(f);
        return AVIERR_BADFORMAT;
    }
    return 0;
}

int32_t AVIFileGetStream(int32_t pfile, intptr_t *ppavi, int32_t fccType, int32_t lParam)
{
    File *f = find((void **)files, pfile);
    *ppavi = 0;
    for (uint32_t i = 0; f && i < f->streams; i++)
        if ((!fccType || f->stream[i].head.fccType == (uint32_t)fccType) && lParam-- == 0)
            return (*ppavi = store((void **)streams, &f->stream[i])) ? 0 : AVIERR_NODATA;
    return AVIERR_NODATA;
}

int32_t AVIStreamStart(int32_t pavi)
{
    Stream *s = find((void **)streams, pavi);
    return s ? (int32_t)s->head.dwStart : -1;
}

int32_t AVIStreamLength(int32_t pavi)
{
    Stream *s = find((void **)streams, pavi);
    return s ? (int32_t)s->head.dwLength : -1;
}

int32_t AVIStreamInfo(int32_t pAVIStream, AVISTREAM_INFO *psi, int32_t lSize)
{
    Stream *s = find((void **)streams, pAVIStream);
    AVISTREAM_INFO info = {0};
    if (!s || lSize < 0)
        return AVIERR_NODATA;
    info.fccType = s->head.fccType;
    info.fccHandler = s->head.fccHandler;
    info.dwFlags = s->head.dwFlags;
    info.wPriority = s->head.wPriority;
    info.wLanguage = s->head.wLanguage;
    info.dwScale = s->head.dwScale;
    info.dwRate = s->head.dwRate;
    info.dwStart = s->head.dwStart;
    info.dwLength = s->head.dwLength;
    info.dwInitialFrames = s->head.dwInitialFrames;
    info.dwSuggestedBufferSize = s->head.dwSuggestedBufferSize;
    info.dwQuality = s->head.dwQuality;
    info.dwSampleSize = s->head.dwSampleSize;
    if (s->head.right > s->head.left && s->head.bottom > s->head.top) {
        info.left = s->head.left, info.top = s->head.top;
        info.right = s->head.right, info.bottom = s->head.bottom;
    } else {
        info.right = s->format.biWidth;
        info.bottom = abs(s->format.biHeight);
    }
    memcpy(psi, &info, (size_t)lSize < sizeof info ? (size_t)lSize : sizeof info);
    return 0;
}

/* Only uncompressed 24-bit frames can be given, and only in their own format: for any other, as
 * when Windows finds no decompressor, the result is 0. */
int32_t AVIStreamGetFrameOpen(intptr_t pAVIStream, const BITMAPINFOHEADER *bih)
{
    Stream *s = find((void **)streams, pAVIStream);
    if (!s || s->format.biCompression != 0 || s->format.biBitCount != 24 || bih->biCompression != 0
        || bih->biBitCount != 24 || bih->biWidth != s->format.biWidth || bih->biHeight != s->format.biHeight
        || bih->biWidth <= 0 || bih->biHeight <= 0)
        return 0;
    GetFrame *g = calloc(1, sizeof *g);
    size_t image = ((size_t)bih->biWidth * 3 + 3) / 4 * 4 * bih->biHeight;
    g->stream = s;
    g->mapped = sizeof(BITMAPINFOHEADER) + image;
    /* The frame's address must fit in a positive Int32, so the mapping is placed below 2 GiB. */
    for (uintptr_t hint = 0x10000000; hint + g->mapped < 0x80000000u && !g->dib; hint += 0x1000000) {
        void *p = mmap((void *)hint, g->mapped, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (p != MAP_FAILED && (uintptr_t)p + g->mapped < 0x80000000u)
            g->dib = p;
        else if (p != MAP_FAILED)
            munmap(p, g->mapped);
    }
    int32_t handle = g->dib ? store((void **)getframes, g) : 0;
    if (!handle) {
        if (g->dib)
            munmap(g->dib, g->mapped);
        free(g);
        return 0;
    }
    *g->dib = *bih;
    g->dib->biSize = sizeof(BITMAPINFOHEADER);
    g->dib->biSizeImage = (int32_t)image;
    return handle;
}

int32_t AVIStreamGetFrame(int32_t pGetFrameObj, int32_t lPos)
{
    GetFrame *g = find((void **)getframes, pGetFrameObj);
    int64_t index = g ? (int64_t)lPos - g->stream->head.dwStart : -1;
    if (index < 0 || index >= g->stream->frames)
        return 0;
    uint32_t size = g->stream->size[index];
    /* An empty chunk repeats the frame before it, which the buffer still holds. */
    memcpy(g->dib + 1, g->stream->data + g->stream->offset[index],
           size < (uint32_t)g->dib->biSizeImage ? size : (uint32_t)g->dib->biSizeImage);
    return (int32_t)(uintptr_t)g->dib;
}

int32_t AVIStreamGetFrameClose(int32_t pGetFrameObj)
{
    GetFrame *g = find((void **)getframes, pGetFrameObj);
    if (!g)
        return AVIERR_NODATA;
    munmap(g->dib, g->mapped);
    free(g);
    getframes[pGetFrameObj - 1] = NULL;
    return 0;
}

int32_t AVIStreamRelease(intptr_t aviStream)
{
    if (!find((void **)streams, aviStream))
        return AVIERR_NODATA;
    streams[aviStream - 1] = NULL;
    return 0;
}

int32_t AVIFileRelease(int32_t pfile)
{
    File *f = find((void **)files, pfile);
    if (!f)
        return AVIERR_NODATA;
    release(f);
    files[pfile - 1] = NULL;
    return 0;
}

/* Every object is freed by its own release call, so nothing is kept for the library as a whole. */
void AVIFileInit(void)
{
}

void AVIFileExit(void)
{
}
