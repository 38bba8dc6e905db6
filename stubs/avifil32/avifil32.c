/* Native replacement for the Windows video DLLs that FenleMex's AviStream_API calls by Declare:
 * the AVIStream calls of avifil32, mmioStringToFOURCCA of winmm and RtlMoveMemory of kernel32,
 * and only those. Decoding is handed on to FFmpeg (libavformat, libavcodec, libswscale), so any
 * file they read plays. Handles are small numbers, and frame memory lies below 2 GiB, because
 * AviStream_API keeps both in Int32. Built as libavifil32.so and copied under the other names
 * that the Declares use (libwinmm.so, libkernel32.so). */
#include <ctype.h>
#include <stdint.h>
#include <string.h>
#include <sys/mman.h>
#include <libavcodec/avcodec.h>
#include <libavformat/avformat.h>
#include <libswscale/swscale.h>

#define AVIERR_BADHANDLE ((int32_t)0x8004406C)
#define AVIERR_FILEOPEN ((int32_t)0x8004406F)
#define AVIERR_NODATA ((int32_t)0x80044073)
#define MMIO_TOUPPER 0x10
#define MAX_STREAMS 64

#pragma pack(push, 1)
typedef struct {
    int32_t fccType, fccHandler, dwFlags, dwCaps;
    int16_t wPriority, wLanguage;
    int32_t dwScale, dwRate, dwStart, dwLength, dwInitialFrames, dwSuggestedBufferSize;
    int32_t dwQuality, dwSampleSize;
    int32_t rcLeft, rcTop, rcRight, rcBottom;
    int32_t dwEditCount, dwFormatChangeCount;
    char szName[64];
} AVISTREAMINFOA;

typedef struct {
    int32_t biSize, biWidth, biHeight;
    int16_t biPlanes, biBitCount;
    int32_t biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant;
} BITMAPINFOHEADER;
#pragma pack(pop)

typedef struct {
    AVFormatContext *fmt;
    int index;                /* the video stream */
    int frames;
    AVCodecContext *dec;      /* set from AVIStreamGetFrameOpen to AVIStreamGetFrameClose */
    struct SwsContext *sws;
    AVFrame *frame;
    AVPacket *pkt;
    int current;              /* the frame held in dib, -1 for none */
    int next;                 /* the frame the decoder gives next, -1 when unknown */
    BITMAPINFOHEADER *dib;    /* header, then bottom-up 32-bit pixels */
    size_t dib_size;
} Stream;

static Stream *streams[MAX_STREAMS + 1];

static Stream *get(int32_t handle) {
    return handle > 0 && handle <= MAX_STREAMS ? streams[handle] : NULL;
}

/* mmap with low hint addresses, no MAP_FIXED; a result reaching 2 GiB is given back. */
static void *low_alloc(size_t size) {
    for (uintptr_t hint = 0x10000000; hint < 0x70000000; hint += 0x1000000) {
        void *p = mmap((void *)hint, size, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (p == MAP_FAILED) continue;
        if ((uintptr_t)p + size <= 0x7FFFFFFF) return p;
        munmap(p, size);
    }
    return NULL;
}

static AVRational rate_of(AVStream *st) {
    if (st->avg_frame_rate.num > 0 && st->avg_frame_rate.den > 0) return st->avg_frame_rate;
    if (st->r_frame_rate.num > 0 && st->r_frame_rate.den > 0) return st->r_frame_rate;
    return (AVRational){25, 1};
}

static int64_t start_of(AVStream *st) {
    return st->start_time == AV_NOPTS_VALUE ? 0 : st->start_time;
}

int32_t mmioStringToFOURCCA(const char *sz, uint32_t flags) {
    unsigned char c[4] = {' ', ' ', ' ', ' '};
    for (int i = 0; i < 4 && sz && sz[i]; i++)
        c[i] = (flags & MMIO_TOUPPER) ? toupper((unsigned char)sz[i]) : (unsigned char)sz[i];
    return (int32_t)(c[0] | c[1] << 8 | c[2] << 16 | (uint32_t)c[3] << 24);
}

void RtlMoveMemory(int32_t destination, int32_t source, int32_t length) {
    memmove((void *)(uintptr_t)(uint32_t)destination, (void *)(uintptr_t)(uint32_t)source, (size_t)length);
}

int32_t AVIStreamOpenFromFileA(int32_t *ppavi, const char *szFile, int32_t fccType, int32_t lParam,
                               int32_t mode, int32_t pclsidHandler) {
    *ppavi = 0;
    int handle = 1;
    while (handle <= MAX_STREAMS && streams[handle]) handle++;
    if (handle > MAX_STREAMS) return AVIERR_FILEOPEN;

    /* Windows takes either separator. */
    char path[4096];
    snprintf(path, sizeof path, "%s", szFile);
    for (char *p = path; *p; p++)
        if (*p == '\\') *p = '/';

    AVFormatContext *fmt = NULL;
    if (avformat_open_input(&fmt, path, NULL, NULL) < 0) return AVIERR_FILEOPEN;
    int index = avformat_find_stream_info(fmt, NULL) < 0 ? -1 : av_find_best_stream(fmt, AVMEDIA_TYPE_VIDEO, -1, -1, NULL, 0);
    int frames = index < 0 ? 0 : (int)fmt->streams[index]->nb_frames;
    if (index >= 0 && frames <= 0) {
        /* No count in the header: count the stream's packets, then go back to the start. */
        AVPacket *pkt = av_packet_alloc();
        while (av_read_frame(fmt, pkt) >= 0) {
            if (pkt->stream_index == index) frames++;
            av_packet_unref(pkt);
        }
        av_packet_free(&pkt);
        av_seek_frame(fmt, index, start_of(fmt->streams[index]), AVSEEK_FLAG_BACKWARD);
    }
    if (frames <= 0) {
        avformat_close_input(&fmt);
        return AVIERR_NODATA;
    }

    Stream *s = calloc(1, sizeof *s);
    s->fmt = fmt;
    s->index = index;
    s->frames = frames;
    streams[handle] = s;
    *ppavi = handle;
    return 0;
}

int32_t AVIStreamInfoA(int32_t pavi, AVISTREAMINFOA *psi, int32_t lSize) {
    Stream *s = get(pavi);
    if (!s) return AVIERR_BADHANDLE;
    AVStream *st = s->fmt->streams[s->index];
    AVRational rate = rate_of(st);
    AVISTREAMINFOA info = {0};
    info.fccType = mmioStringToFOURCCA("vids", 0);
    info.fccHandler = (int32_t)st->codecpar->codec_tag;
    info.dwScale = rate.den;
    info.dwRate = rate.num;
    info.dwLength = s->frames;
    info.dwSuggestedBufferSize = st->codecpar->width * st->codecpar->height * 4;
    info.rcRight = st->codecpar->width;
    info.rcBottom = st->codecpar->height;
    memcpy(psi, &info, lSize < (int32_t)sizeof info ? (size_t)lSize : sizeof info);
    return 0;
}

int32_t AVIStreamBeginStreaming(int32_t pavi, int32_t lStart, int32_t lEnd, int32_t lRate) {
    return get(pavi) ? 0 : AVIERR_BADHANDLE;
}

int32_t AVIStreamEndStreaming(int32_t pavi) {
    return get(pavi) ? 0 : AVIERR_BADHANDLE;
}

/* Decodes the next frame into s->frame; 0 at the end of the stream or on an error. */
static int decode_next(Stream *s) {
    for (;;) {
        int r = avcodec_receive_frame(s->dec, s->frame);
        if (r == 0) return 1;
        if (r != AVERROR(EAGAIN)) return 0;
        if (av_read_frame(s->fmt, s->pkt) < 0) {
            if (avcodec_send_packet(s->dec, NULL) < 0) return 0;
            continue;
        }
        if (s->pkt->stream_index == s->index) avcodec_send_packet(s->dec, s->pkt);
        av_packet_unref(s->pkt);
    }
}

static void seek_to(Stream *s, int n) {
    AVStream *st = s->fmt->streams[s->index];
    int64_t ts = start_of(st) + av_rescale_q(n, av_inv_q(rate_of(st)), st->time_base);
    if (av_seek_frame(s->fmt, s->index, ts, AVSEEK_FLAG_BACKWARD) < 0)
        av_seek_frame(s->fmt, s->index, start_of(st), AVSEEK_FLAG_BACKWARD);
    avcodec_flush_buffers(s->dec);
    s->next = -1;
}

/* Puts frame n into s->dib; 0 when it can't be decoded. */
static int read_frame(Stream *s, int n) {
    if (n < 0) n = 0;
    if (n >= s->frames) n = s->frames - 1;
    if (n == s->current) return 1;
    if (s->next < 0 || n < s->next || n > s->next + 60) seek_to(s, n);

    AVStream *st = s->fmt->streams[s->index];
    int got = -1;
    while (got < n) {
        if (!decode_next(s)) return 0;
        int64_t ts = s->frame->best_effort_timestamp;
        got = ts != AV_NOPTS_VALUE ? (int)av_rescale_q(ts - start_of(st), st->time_base, av_inv_q(rate_of(st)))
                                   : (s->next >= 0 ? s->next : n);
        s->next = got + 1;
    }

    int w = s->dib->biWidth, h = s->dib->biHeight;
    s->sws = sws_getCachedContext(s->sws, s->frame->width, s->frame->height, s->frame->format, w, h,
                                  AV_PIX_FMT_BGRA, SWS_BILINEAR, NULL, NULL, NULL);
    if (!s->sws) return 0;
    /* Bottom-up: the top row of the picture goes to the last row of the DIB. */
    uint8_t *dst[4] = {(uint8_t *)(s->dib + 1) + (size_t)(h - 1) * w * 4};
    int stride[4] = {-w * 4};
    sws_scale(s->sws, (const uint8_t *const *)s->frame->data, s->frame->linesize, 0, s->frame->height, dst, stride);
    s->current = n;
    return 1;
}

static void close_decoder(Stream *s) {
    avcodec_free_context(&s->dec);
    sws_freeContext(s->sws);
    s->sws = NULL;
    av_frame_free(&s->frame);
    av_packet_free(&s->pkt);
    if (s->dib) munmap(s->dib, s->dib_size);
    s->dib = NULL;
}

int32_t AVIStreamGetFrameOpen(int32_t pavi, int32_t lpbiWanted) {
    Stream *s = get(pavi);
    if (!s) return 0;
    if (s->dec) return pavi;
    AVCodecParameters *par = s->fmt->streams[s->index]->codecpar;
    const AVCodec *codec = avcodec_find_decoder(par->codec_id);
    if (!codec || par->width <= 0 || par->height <= 0) return 0;

    s->dec = avcodec_alloc_context3(codec);
    s->frame = av_frame_alloc();
    s->pkt = av_packet_alloc();
    s->dib_size = sizeof(BITMAPINFOHEADER) + (size_t)par->width * par->height * 4;
    s->dib = low_alloc(s->dib_size);
    if (!s->dib || avcodec_parameters_to_context(s->dec, par) < 0 || avcodec_open2(s->dec, codec, NULL) < 0) {
        close_decoder(s);
        return 0;
    }
    memset(s->dib, 0, sizeof(BITMAPINFOHEADER));
    s->dib->biSize = sizeof(BITMAPINFOHEADER);
    s->dib->biWidth = par->width;
    s->dib->biHeight = par->height;
    s->dib->biPlanes = 1;
    s->dib->biBitCount = 32;
    s->dib->biSizeImage = par->width * par->height * 4;
    s->current = -1;
    s->next = -1;
    if (!read_frame(s, 0)) {
        close_decoder(s);
        return 0;
    }
    return pavi;
}

int32_t AVIStreamGetFrame(int32_t pg, int32_t lPos) {
    Stream *s = get(pg);
    if (!s || !s->dec || !read_frame(s, lPos)) return 0;
    return (int32_t)(uintptr_t)s->dib;
}

int32_t AVIStreamGetFrameClose(int32_t pg) {
    Stream *s = get(pg);
    if (!s) return AVIERR_BADHANDLE;
    close_decoder(s);
    return 0;
}

int32_t AVIStreamRelease(int32_t pavi) {
    Stream *s = get(pavi);
    if (!s) return 0;
    close_decoder(s);
    avformat_close_input(&s->fmt);
    free(s);
    streams[pavi] = NULL;
    return 0;
}
