/* Stand-in for the maker's native "VisionKitApi.dll" and the devices behind it: simulated GigE cameras,
 * a Camera Link frame-grabber card and its camera, written from the callers in 006 and 007.
 * Built as libVisionKitApi.so; -DVB_CONTRACT builds the variant the Visual Basic part (006) expects.
 * VISIONKIT_STUB_DROP_AFTER=N makes a connected device drop off after sending N frames. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>
#include <time.h>
#include <errno.h>

#define OK 0
#define ERROR_INVALIED_HANDLE 0xFA000000u
#define ERROR_INVALIED_INDEX 0xFA000003u
#define ERROR_INVALIED_PARA 0xFA000006u
#define ERROR_NOT_FEATURE 0xFA000008u
#define ERROR_FEATURE_NOT_ACCESS 0xFA00000Bu
#define ERR_INSUFFICIENT_BUFFER 0x80000003u
#define ERR_CAMERA_NOT_CONNECTED 0x80000007u
#define ERR_CAMERA_ALREADY_CONNECTED 0x80000008u
#define ERR_CAMERA_NOT_STREAMING 0x8000000Au
#define ERR_CAMERA_ALREADY_STREAMING 0x8000000Bu
#define ERR_CAMERA_MESSAGE_NOT_MONITORING 0x8000000Du
#define ERR_CAMERA_MESSAGE_ALREADY_MONITORING 0x8000000Eu
#define ERR_TIME_OUT 0x80000019u
#define ERR_CONFIG_LOAD_FAILED 0x80000022u
#define ERR_CONFIG_LOAD_HAVE_FAILNODE 0x80000023u
#define ERR_CONFIG_SAVE_FAILED 0x80000024u

/* Feature_Type numbering */
enum { T_INT = 2, T_BOOL = 3, T_CMD = 4, T_FLOAT = 5, T_STRING = 6, T_CATEGORY = 8, T_ENUM = 9, T_ENTRY = 10 };
enum { ACCESS_WO = 2, ACCESS_RO = 3, ACCESS_RW = 4 };
/* handle kinds */
enum { K_CAMERA = 0x56434d31, K_CARD, K_ROOT, K_FEATURE, K_ENTRY };
/* device kinds; VkGetCameraType answers these (2 = CAMERA_TYPE.IF_TYPE_CAMERALINK in the C# library) */
enum { D_GIGE = 1, D_CARD = 2, D_CLCAM = 3 };
#define TYPE_BIT_GIGE 0x8
#define TYPE_BIT_SG 0x10

#define PF_MONO8 0x1080001u
#define PF_MONO10 0x1100003u
#define PF_MONO12 0x1100005u
#define PF_MONO16 0x1100007u
#define PF_BAYER_RG8 0x1080009u
#define PF_RGB8 0x2180014u
#define PF_BGR8 0x2180015u

#define NCH 4
#define MAXQ 256
#define MAXF 40
#define NDEV 4

typedef void (*ImageCb)(uint32_t image, void *context);
typedef void (*DisconnCb)(uint32_t ev, void *context);
typedef struct { uint32_t eventId, channelIndex, blockIdHigh, blockIdLow, timeStampHigh, timeStampLow; } EVENT_ITEM;
typedef void (*MsgCb)(EVENT_ITEM *ev, const char *data, uint32_t len, void *context);

typedef struct {
    uint16_t fieldInfo, imageType;
    uint32_t timeStampHigh, timeStampLow, format, width, height, startX, startY, padding, actualHeight, packetsLost, packetsResend;
    uint64_t blockId;
    uint16_t channel, flagExt;
    uint32_t reserved1;
} IMAGEINFO;

typedef struct {
    int32_t type, imin; float dmin; int32_t imax; float dmax; int32_t istep; float dstep; int32_t stringLength;
} FEATURETYPEINFO;

struct Device;
typedef struct { int kind; struct Device *dev; } Handle;
typedef struct { int kind; struct Feature *f; int idx; } EntryNode;
typedef struct Feature {
    int kind;
    struct Device *dev;
    const char *name;
    int type, access;
    int64_t iv, imin, imax, istep;
    double dv, dmin, dmax, dstep;
    char sv[64];
    const char *const *entries;
    int nentries;
    EntryNode en[8];
} Feature;

typedef struct {
    int running, active, pending;
    ImageCb cb;
    void *ctx;
    pthread_t tid;
    pthread_cond_t cond;
    uint32_t q[MAXQ];
    int qhead, qcount, qcap;
    uint64_t blockId;
} Stream;

typedef struct Device {
    Handle cam_h, card_h, root;
    int kind, type_bit;
    char name[64];
    int connected;
    DisconnCb dcb;
    void *dctx;
    int grab_mode, sensor_w, sensor_h;
    Feature f[MAXF];
    int nf;
    Stream s[NCH];
    uint64_t st_images, st_lost, st_err, st_seg_lost, st_seg_resend, st_last_ts, st_next_block;
    uint64_t sent_since_connect, mac;
    MsgCb mcb;
    void *mctx;
    int monitoring;
    unsigned char regs[4096];
    struct Device *card, *attached;
} Device;

typedef struct Img { uint32_t handle; IMAGEINFO info; unsigned char *buf; int len; } Img;

static pthread_mutex_t g_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_queue_cond = PTHREAD_COND_INITIALIZER;
static Device g_dev[NDEV];
static int g_ready;
static Device *g_enum[NDEV];
static int g_nenum;
#define NIMG 8192
static Img *g_img[NIMG];
static uint32_t g_next_img = 1;

static const char *const E_ACQ[] = {"Continuous", "SingleFrame", "MultiFrame"};
static const char *const E_TRIMODE[] = {"Off", "SoftwareTrigger", "HardwareTrigger"};
static const char *const E_TRISRC[] = {"Line0", "Line1", "Line2"};
static const char *const E_FLIP[] = {"None", "Horizontal", "Vertical", "Both"};
static const char *const E_PIXFMT[] = {"Mono8", "Mono12", "BayerRG8"};
static const uint32_t PIXFMT_CODES[] = {PF_MONO8, PF_MONO12, PF_BAYER_RG8};
static const char *const E_CLCONF[] = {"Base", "Medium", "Full", "Deca"};
static const char *const E_COLOR[] = {"Mono", "BayerRG"};
static const char *const E_DEPTH[] = {"Bpp8", "Bpp12"};
static const char *const E_SCAN[] = {"AreaScan", "LineScan"};
static const char *const E_TAP[] = {"Geometry_1X_1Y", "Geometry_1X2_1Y", "Geometry_1X4_1Y"};
static const char *const E_CC1[] = {"Low", "High", "ExposureSignal"};
static const char *const E_TRIGSRC[] = {"InternalTrigger", "Software", "ExternalLine0"};
static const char *const E_ONOFF[] = {"Off", "On"};
#define N(a) ((int)(sizeof(a) / sizeof((a)[0])))

static Feature *add(Device *d, const char *name, int type, int access)
{
    Feature *f = &d->f[d->nf++];
    memset(f, 0, sizeof(*f));
    f->kind = K_FEATURE;
    f->dev = d;
    f->name = name;
    f->type = type;
    f->access = access;
    return f;
}
static void add_int(Device *d, const char *name, int64_t v, int64_t mn, int64_t mx, int64_t step)
{
    Feature *f = add(d, name, T_INT, ACCESS_RW);
    f->iv = v; f->imin = mn; f->imax = mx; f->istep = step;
}
static void add_float(Device *d, const char *name, double v, double mn, double mx, double step)
{
    Feature *f = add(d, name, T_FLOAT, ACCESS_RW);
    f->dv = v; f->dmin = mn; f->dmax = mx; f->dstep = step;
}
static void add_enum(Device *d, const char *name, const char *const *entries, int n, int v)
{
    Feature *f = add(d, name, T_ENUM, ACCESS_RW);
    f->entries = entries; f->nentries = n; f->iv = v; f->imax = n - 1; f->istep = 1;
    for (int i = 0; i < n; i++) { f->en[i].kind = K_ENTRY; f->en[i].f = f; f->en[i].idx = i; }
}
static void add_string(Device *d, const char *name, const char *v, int access)
{
    Feature *f = add(d, name, T_STRING, access);
    snprintf(f->sv, sizeof(f->sv), "%s", v);
}

static void init_device(Device *d, int kind, const char *name)
{
    memset(d, 0, sizeof(*d));
    d->cam_h.kind = K_CAMERA; d->cam_h.dev = d;
    d->card_h.kind = K_CARD; d->card_h.dev = d;
    d->root.kind = K_ROOT; d->root.dev = d;
    d->kind = kind;
    snprintf(d->name, sizeof(d->name), "%s", name);
    for (int c = 0; c < NCH; c++) { pthread_cond_init(&d->s[c].cond, NULL); d->s[c].qcap = 8; }
    add_string(d, "DeviceModelName", name, ACCESS_RO);
    if (kind == D_CARD) {
        d->type_bit = TYPE_BIT_SG;
        add_enum(d, "ClConfiguration", E_CLCONF, N(E_CLCONF), 0);
        add_enum(d, "CameraColorType", E_COLOR, N(E_COLOR), 0);
        add_enum(d, "CameraPixelDepth", E_DEPTH, N(E_DEPTH), 0);
        add_enum(d, "CameraScanType", E_SCAN, N(E_SCAN), 0);
        add_enum(d, "DeviceTapGeometry", E_TAP, N(E_TAP), 0);
        add_enum(d, "CL_CC1", E_CC1, N(E_CC1), 0);
        add_enum(d, "LineTriggerSource", E_TRIGSRC, N(E_TRIGSRC), 0);
        add_enum(d, "FrameTriggerSource", E_TRIGSRC, N(E_TRIGSRC), 0);
        add_enum(d, "LineTriggerEnable", E_ONOFF, N(E_ONOFF), 0);
        add_enum(d, "FrameTriggerEnable", E_ONOFF, N(E_ONOFF), 0);
        add_int(d, "CameraWidth", 1024, 64, 8192, 8);
        add_int(d, "CameraHeight", 768, 1, 8192, 1);
        add_float(d, "LineInternalTriggerRate", 10000.0, 100.0, 100000.0, 1.0);
        add_float(d, "FrameInternalTriggerRate", 10.0, 1.0, 100.0, 0.1);
        add(d, "LineTriggerSoftware", T_CMD, ACCESS_WO);
        add(d, "FrameTriggerSoftware", T_CMD, ACCESS_WO);
        return;
    }
    add_enum(d, "AcquisitionMode", E_ACQ, N(E_ACQ), 0);
    add_enum(d, "TriggerMode", E_TRIMODE, N(E_TRIMODE), 0);
    add_enum(d, "TriggerSource", E_TRISRC, N(E_TRISRC), 0);
    add_enum(d, "FlipMode", E_FLIP, N(E_FLIP), 0);
    add_enum(d, "PixelFormat", E_PIXFMT, N(E_PIXFMT), 0);
    add(d, "ROIEnable", T_BOOL, ACCESS_RW)->imax = 1;
    add_int(d, "AcquisitionFrameCount", 5, 1, 1000, 1);
    add_int(d, "ExposureTime", 5000, 10, 1000000, 1);
    add_int(d, "Gain", 10, 0, 100, 1);
    add(d, "TriggerSoftware", T_CMD, ACCESS_WO);
    add_string(d, "DeviceUserID", "", ACCESS_RW);
    if (kind == D_GIGE) {
        d->type_bit = TYPE_BIT_GIGE;
        d->sensor_w = 1280; d->sensor_h = 1024;
        add_int(d, "AcquisitionFrameRate", 10, 1, 60, 1);
        add_int(d, "OffsetX", 0, 0, 1264, 8);
        add_int(d, "OffsetY", 0, 0, 1022, 2);
        add_int(d, "Width", 640, 16, 1280, 8);
        add_int(d, "Height", 480, 2, 1024, 2);
        add(d, "MultiFrameAcquisitionCommand", T_CMD, ACCESS_WO);
    } else {
        d->type_bit = TYPE_BIT_SG;
        d->sensor_w = 1280; d->sensor_h = 1024;
        add_int(d, "ROIX", 0, 0, 1264, 8);
        add_int(d, "ROIY", 0, 0, 1023, 1);
        add_int(d, "ROIWidth", 640, 16, 1280, 8);
        add_int(d, "ROIHeight", 480, 1, 1024, 1);
        add_int(d, "FrameRate", 10, 1, 60, 1);
        add(d, "AcquisitionCmd", T_CMD, ACCESS_WO);
    }
}

static void setup(void)
{
    if (g_ready) return;
    init_device(&g_dev[0], D_GIGE, "GigE camera 0");
    init_device(&g_dev[1], D_GIGE, "GigE camera 1");
    init_device(&g_dev[2], D_CARD, "CameraLink card 0");
    init_device(&g_dev[3], D_CLCAM, "CameraLink camera 0");
    g_dev[0].mac = 0x00111C000001ull;
    g_dev[1].mac = 0x00111C000002ull;
    g_dev[2].attached = &g_dev[3];
    g_dev[3].card = &g_dev[2];
    g_ready = 1;
}

/* ---- lookups (called with g_lock held) ---- */
static Device *dev_of(void *h, int kind)
{
    setup();
    for (int i = 0; i < NDEV; i++) {
        if (kind != K_CARD && h == &g_dev[i].cam_h) return &g_dev[i];
        if (kind != K_CAMERA && h == &g_dev[i].card_h && g_dev[i].kind == D_CARD) return &g_dev[i];
    }
    return NULL;
}
static int is_card_handle(void *h) { return h && dev_of(h, K_CARD) != NULL; }
static Feature *feat(Device *d, const char *name)
{
    for (int i = 0; name && i < d->nf; i++)
        if (strcmp(d->f[i].name, name) == 0) return &d->f[i];
    return NULL;
}
static int64_t fint(Device *d, const char *name) { Feature *f = feat(d, name); return f ? f->iv : 0; }
static double fdbl(Device *d, const char *name) { Feature *f = feat(d, name); return f ? f->dv : 0; }
static int fenum_is(Device *d, const char *name, const char *entry)
{
    Feature *f = feat(d, name);
    return f && strcmp(f->entries[f->iv], entry) == 0;
}
/* Resolves a feature by device handle (camera or card) and name. */
static uint32_t lookup(void *h, const char *name, Feature **out)
{
    Device *d = dev_of(h, 0);
    if (!d) return ERROR_INVALIED_HANDLE;
    if (h == &d->cam_h && !d->connected) return ERR_CAMERA_NOT_CONNECTED;
    *out = feat(d, name);
    return *out ? OK : ERROR_NOT_FEATURE;
}
/* Resolves a node handle; entry is set for enum entry nodes, f stays NULL for the root. */
static uint32_t node_of(void *node, Device **dp, Feature **fp, EntryNode **ep)
{
    setup();
    *fp = NULL; *ep = NULL;
    for (int i = 0; i < NDEV; i++) {
        Device *d = &g_dev[i];
        *dp = d;
        if (node == &d->root) return d->connected ? OK : ERR_CAMERA_NOT_CONNECTED;
        for (int j = 0; j < d->nf; j++) {
            Feature *f = &d->f[j];
            if (node == f) { *fp = f; return d->connected ? OK : ERR_CAMERA_NOT_CONNECTED; }
            for (int k = 0; k < f->nentries; k++)
                if (node == &f->en[k]) { *fp = f; *ep = &f->en[k]; return d->connected ? OK : ERR_CAMERA_NOT_CONNECTED; }
        }
    }
    return ERROR_INVALIED_HANDLE;
}

/* ---- typed feature access, shared by the name and node calls (g_lock held) ---- */
static uint32_t want(Feature *f, int type, int write)
{
    if (f->type != type) return ERROR_INVALIED_PARA;
    if (write && f->access == ACCESS_RO) return ERROR_FEATURE_NOT_ACCESS;
    if (!write && f->access == ACCESS_WO) return ERROR_FEATURE_NOT_ACCESS;
    return OK;
}
static uint32_t set_int(Feature *f, int64_t v)
{
    uint32_t r = want(f, T_INT, 1);
    if (r) return r;
    if (v < f->imin || v > f->imax || (v - f->imin) % f->istep) return ERROR_INVALIED_PARA;
    f->iv = v;
    return OK;
}
static uint32_t set_bool(Feature *f, uint32_t v)
{
    uint32_t r = want(f, T_BOOL, 1);
    if (!r) f->iv = v != 0;
    return r;
}
static uint32_t set_float(Feature *f, double v)
{
    uint32_t r = want(f, T_FLOAT, 1);
    if (r) return r;
    if (v < f->dmin || v > f->dmax) return ERROR_INVALIED_PARA;
    f->dv = v;
    return OK;
}
static uint32_t set_string(Feature *f, const char *v)
{
    uint32_t r = want(f, T_STRING, 1);
    if (r) return r;
    if (!v || strlen(v) >= sizeof(f->sv)) return ERROR_INVALIED_PARA;
    strcpy(f->sv, v);
    return OK;
}
static uint32_t set_enum_index(Feature *f, uint32_t v)
{
    uint32_t r = want(f, T_ENUM, 1);
    if (r) return r;
    if (v >= (uint32_t)f->nentries) return ERROR_INVALIED_PARA;
    f->iv = v;
    return OK;
}
static uint32_t set_enum_name(Feature *f, const char *v)
{
    uint32_t r = want(f, T_ENUM, 1);
    if (r) return r;
    for (int i = 0; v && i < f->nentries; i++)
        if (strcmp(f->entries[i], v) == 0) { f->iv = i; return OK; }
    return ERROR_INVALIED_PARA;
}
static void copy_name(char *dst, size_t cap, const char *src)
{
    if (!dst || !cap) return;
    strncpy(dst, src, cap - 1);
    dst[cap - 1] = 0;
}

/* ---- images ---- */
static Img *img_new(const IMAGEINFO *info, int len)
{
    Img *im = calloc(1, sizeof(Img));
    im->info = *info;
    im->len = len;
    im->buf = malloc(len > 0 ? len : 1);
    while (g_img[g_next_img % NIMG] || g_next_img == 0) g_next_img++;
    im->handle = g_next_img++;
    g_img[im->handle % NIMG] = im;
    return im;
}
static Img *img_get(uint32_t h)
{
    Img *im = h ? g_img[h % NIMG] : NULL;
    return im && im->handle == h ? im : NULL;
}
static void img_free(uint32_t h)
{
    Img *im = img_get(h);
    if (!im) return;
    g_img[h % NIMG] = NULL;
    free(im->buf);
    free(im);
}
static int bytes_per_pixel(uint32_t fmt)
{
    return (fmt >> 16 & 0xff) / 8;
}
static uint64_t now_us(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    return (uint64_t)ts.tv_sec * 1000000u + ts.tv_nsec / 1000;
}

/* Makes a frame from the device's current features: a pattern that moves with the block id. */
static Img *make_frame(Device *d, uint32_t channel, uint64_t blockId)
{
    IMAGEINFO info;
    memset(&info, 0, sizeof(info));
    info.imageType = 1;
    if (d->kind == D_CARD) {
        info.width = (uint32_t)fint(d, "CameraWidth");
        info.height = (uint32_t)fint(d, "CameraHeight");
        info.format = fenum_is(d, "CameraColorType", "BayerRG") ? PF_BAYER_RG8
                      : fenum_is(d, "CameraPixelDepth", "Bpp12") ? PF_MONO12 : PF_MONO8;
    } else {
        if (d->kind == D_GIGE) {
            info.width = (uint32_t)fint(d, "Width");
            info.height = (uint32_t)fint(d, "Height");
            info.startX = (uint32_t)fint(d, "OffsetX");
            info.startY = (uint32_t)fint(d, "OffsetY");
        } else if (fint(d, "ROIEnable")) {
            info.width = (uint32_t)fint(d, "ROIWidth");
            info.height = (uint32_t)fint(d, "ROIHeight");
            info.startX = (uint32_t)fint(d, "ROIX");
            info.startY = (uint32_t)fint(d, "ROIY");
        } else {
            info.width = d->sensor_w;
            info.height = d->sensor_h;
        }
        info.format = PIXFMT_CODES[fint(d, "PixelFormat")];
    }
    uint64_t ts = now_us();
    info.actualHeight = info.height;
    info.blockId = blockId;
    info.timeStampHigh = (uint32_t)(ts >> 32);
    info.timeStampLow = (uint32_t)ts;
    info.channel = (uint16_t)channel;
    int bpp = bytes_per_pixel(info.format);
    Img *im = img_new(&info, (int)(info.width * info.height * bpp));
    unsigned shift = (unsigned)(blockId * 4);
    for (uint32_t y = 0; y < info.height; y++) {
        unsigned char *row = im->buf + (size_t)y * info.width * bpp;
        for (uint32_t x = 0; x < info.width; x++) {
            unsigned v = (x + y + shift) & 0xff;
            if (info.format == PF_MONO12) {
                unsigned v12 = v << 4;
                row[2 * x] = v12 & 0xff;
                row[2 * x + 1] = v12 >> 8;
            } else if (info.format == PF_BAYER_RG8) {
                int c = (y & 1) * 2 + (x & 1); /* R G / G B */
                row[x] = (unsigned char)(c == 0 ? v : c == 3 ? 255 - v : ((x >> 4) + shift) * 8);
            } else {
                row[x] = (unsigned char)v;
            }
        }
    }
    d->st_last_ts = ts;
    return im;
}

/* ---- streams ---- */
/* Takes the oldest frame of a stream's manual-mode queue (g_lock held, queue not empty). */
static uint32_t queue_pop(Stream *s)
{
    uint32_t h = s->q[s->qhead];
    s->qhead = (s->qhead + 1) % MAXQ;
    s->qcount--;
    return h;
}
static int triggered(Device *d)
{
    if (d->kind == D_CARD)
        return (fenum_is(d, "FrameTriggerEnable", "On") && fenum_is(d, "FrameTriggerSource", "Software"))
               || (d->attached && d->attached->connected && !fenum_is(d->attached, "TriggerMode", "Off"));
    return !fenum_is(d, "TriggerMode", "Off");
}
static double frame_rate(Device *d)
{
    double r = d->kind == D_CARD ? fdbl(d, "FrameInternalTriggerRate")
               : (double)fint(d, d->kind == D_GIGE ? "AcquisitionFrameRate" : "FrameRate");
    return r < 1 ? 1 : r > 30 ? 30 : r;
}
static void add_pending(Device *d, int n)
{
    for (int c = 0; c < NCH; c++)
        if (d->s[c].running) { d->s[c].pending += n; pthread_cond_broadcast(&d->s[c].cond); }
}
static void stop_streams(Device *d)
{
    for (int c = 0; c < NCH; c++) { d->s[c].running = 0; pthread_cond_broadcast(&d->s[c].cond); }
}
static void timed_wait(pthread_cond_t *cond, int ms)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    ts.tv_sec += ms / 1000;
    ts.tv_nsec += (long)(ms % 1000) * 1000000L;
    if (ts.tv_nsec >= 1000000000L) { ts.tv_sec++; ts.tv_nsec -= 1000000000L; }
    pthread_cond_timedwait(cond, &g_lock, &ts);
}

typedef struct { Device *d; int ch; } StreamArg;

static void *stream_main(void *p)
{
    StreamArg a = *(StreamArg *)p;
    free(p);
    Device *d = a.d;
    Stream *s = &d->s[a.ch];
    const char *drop_env = getenv("VISIONKIT_STUB_DROP_AFTER");
    uint64_t drop_after = drop_env ? strtoull(drop_env, NULL, 10) : 0;
    pthread_mutex_lock(&g_lock);
    while (s->running) {
        if (triggered(d)) {
            if (s->pending == 0) { timed_wait(&s->cond, 100); continue; }
            s->pending--;
        } else {
            s->pending = 0;
        }
        Img *im = make_frame(d, a.ch, s->blockId++);
        uint32_t h = im->handle;
        d->st_images++;
        d->st_next_block = s->blockId;
        d->sent_since_connect++;
        ImageCb cb = s->cb;
        void *ctx = s->ctx;
        MsgCb mcb = d->monitoring ? d->mcb : NULL;
        void *mctx = d->mctx;
        int manual = d->grab_mode == 1;
        if (manual) {
            if (s->qcount == s->qcap) {
                img_free(queue_pop(s));
                d->st_lost++;
            }
            s->q[(s->qhead + s->qcount++) % MAXQ] = h;
            pthread_cond_broadcast(&g_queue_cond);
        }
        EVENT_ITEM ev = {0x9001, (uint32_t)a.ch, (uint32_t)(im->info.blockId >> 32), (uint32_t)im->info.blockId,
                         im->info.timeStampHigh, im->info.timeStampLow};
        int drop = drop_after && d->sent_since_connect >= drop_after;
        pthread_mutex_unlock(&g_lock);
        if (!manual) {
            if (cb) cb(h, ctx);
            else { pthread_mutex_lock(&g_lock); img_free(h); pthread_mutex_unlock(&g_lock); }
        }
        if (mcb) {
            char text[64];
            snprintf(text, sizeof(text), "frame %llu sent", (unsigned long long)ev.blockIdLow);
            mcb(&ev, text, (uint32_t)strlen(text), mctx);
        }
        pthread_mutex_lock(&g_lock);
        if (drop && d->connected) {
            DisconnCb dcb = d->dcb;
            void *dctx = d->dctx;
            stop_streams(d);
            d->connected = 0;
            d->monitoring = 0;
            pthread_mutex_unlock(&g_lock);
            if (dcb) dcb(1, dctx);
            pthread_mutex_lock(&g_lock);
            break;
        }
        if (s->running && !triggered(d)) timed_wait(&s->cond, (int)(1000.0 / frame_rate(d)));
    }
    s->active = 0;
    pthread_cond_broadcast(&s->cond);
    pthread_mutex_unlock(&g_lock);
    return NULL;
}

/* Stops one stream and waits until its thread has delivered its last frame (g_lock held). */
static void stop_stream(Stream *s)
{
    s->running = 0;
    pthread_cond_broadcast(&s->cond);
    if (s->active && pthread_equal(s->tid, pthread_self())) return;
    while (s->active) pthread_cond_wait(&s->cond, &g_lock);
}

#define LOCKED(expr) do { pthread_mutex_lock(&g_lock); uint32_t r_ = (expr); pthread_mutex_unlock(&g_lock); return (int)r_; } while (0)

/* ================= manager ================= */
const char *VkGetVersion(void) { return "VisionKitApi stand-in 1.0.0"; }

int VkEnumCameraByType(int device_type)
{
    pthread_mutex_lock(&g_lock);
    setup();
    g_nenum = 0;
    for (int i = 0; i < NDEV; i++)
        if (g_dev[i].type_bit & device_type) g_enum[g_nenum++] = &g_dev[i];
    int n = g_nenum;
    pthread_mutex_unlock(&g_lock);
    return n;
}
int VkGetCameraNameByIndex(int idx, char *name, int len)
{
    pthread_mutex_lock(&g_lock);
    uint32_t r = ERROR_INVALIED_INDEX;
    if (idx >= 0 && idx < g_nenum) { copy_name(name, len, g_enum[idx]->name); r = OK; }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
void *VkGetCameraByName(const char *name)
{
    pthread_mutex_lock(&g_lock);
    setup();
    void *h = NULL;
    for (int i = 0; name && i < NDEV; i++)
        if (strcmp(g_dev[i].name, name) == 0) h = &g_dev[i].cam_h;
    pthread_mutex_unlock(&g_lock);
    return h;
}
int VkEnumCard(int device_type)
{
    pthread_mutex_lock(&g_lock);
    setup();
    int n = 0;
    for (int i = 0; i < NDEV; i++)
        if (g_dev[i].kind == D_CARD && (g_dev[i].type_bit & device_type)) n++;
    pthread_mutex_unlock(&g_lock);
    return n;
}
static Device *card_at(int idx)
{
    setup();
    for (int i = 0; i < NDEV; i++)
        if (g_dev[i].kind == D_CARD && idx-- == 0) return &g_dev[i];
    return NULL;
}
int VkGetCardName(int idx, char *name, int len)
{
    pthread_mutex_lock(&g_lock);
    Device *d = card_at(idx);
    if (d) copy_name(name, len, d->name);
    pthread_mutex_unlock(&g_lock);
    return d ? OK : (int)ERROR_INVALIED_INDEX;
}
void *VkGetCard(const char *name)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    void *h = NULL;
    for (int i = 0; (d = card_at(i)) != NULL; i++)
        if (name && strcmp(d->name, name) == 0) h = &d->card_h;
    pthread_mutex_unlock(&g_lock);
    return h;
}
int VkDeviceRelease(void) { return OK; }

/* ================= card ================= */
int VkGetCardType(void *card)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(card, K_CARD);
    pthread_mutex_unlock(&g_lock);
    return d ? D_CARD : (int)ERROR_INVALIED_HANDLE;
}
int VkEnumCamera(void *card)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(card, K_CARD);
    pthread_mutex_unlock(&g_lock);
    return d && d->attached ? 1 : 0;
}
int VkGetCameraName(void *card, int idx, char *name, int len)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(card, K_CARD);
    uint32_t r = !d ? ERROR_INVALIED_HANDLE : idx != 0 || !d->attached ? ERROR_INVALIED_INDEX : OK;
    if (!r) copy_name(name, len, d->attached->name);
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
void *VkGetCamera(void *card, const char *name)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(card, K_CARD);
    void *h = d && d->attached && name && strcmp(d->attached->name, name) == 0 ? &d->attached->cam_h : NULL;
    pthread_mutex_unlock(&g_lock);
    return h;
}
void VkCardRelease(void *card) { (void)card; }

/* ================= camera ================= */
int VkGetCameraType(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    pthread_mutex_unlock(&g_lock);
    return d ? d->kind : (int)ERROR_INVALIED_HANDLE;
}
int VkConnectCamera(void *cam, DisconnCb cb, void *ctx)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    uint32_t r = !d ? ERROR_INVALIED_HANDLE : d->connected ? ERR_CAMERA_ALREADY_CONNECTED : OK;
    if (!r) {
        d->connected = 1;
        d->dcb = cb;
        d->dctx = ctx;
        d->sent_since_connect = 0;
        d->grab_mode = 0;
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkIsConnected(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    uint32_t r = !d ? ERROR_INVALIED_HANDLE : d->connected ? OK : ERR_CAMERA_NOT_CONNECTED;
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
static void release_queue(Stream *s)
{
    while (s->qcount) img_free(queue_pop(s));
}
static uint32_t disconnect(Device *d)
{
    if (!d) return ERROR_INVALIED_HANDLE;
    if (!d->connected) return ERR_CAMERA_NOT_CONNECTED;
    for (int c = 0; c < NCH; c++) { stop_stream(&d->s[c]); release_queue(&d->s[c]); }
    d->connected = 0;
    d->monitoring = 0;
    d->dcb = NULL;
    return OK;
}
int VkDisconnectCamera(void *cam) { LOCKED(disconnect(dev_of(cam, K_CAMERA))); }
void VkCameraRelease(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    if (d && d->connected) disconnect(d);
    pthread_mutex_unlock(&g_lock);
}
static uint32_t check_cam(void *cam, Device **out)
{
    *out = dev_of(cam, K_CAMERA);
    return !*out ? ERROR_INVALIED_HANDLE : !(*out)->connected ? ERR_CAMERA_NOT_CONNECTED : OK;
}
static uint32_t check_connected(void *cam)
{
    Device *d;
    return check_cam(cam, &d);
}
int VkSetMaxBaudrateDownXmlSupport(void *cam, uint32_t v) { (void)v; LOCKED(dev_of(cam, K_CAMERA) ? OK : ERROR_INVALIED_HANDLE); }
int VkUnfullyFrameIsUse(void *cam, uint32_t v) { (void)v; LOCKED(check_connected(cam)); }
int VkSupportVariableFrame(void *cam, uint32_t v) { (void)v; LOCKED(check_connected(cam)); }
int VkMemoryPoolInit(void *cam, uint32_t count, uint32_t type) { (void)type; LOCKED(count ? check_connected(cam) : ERROR_INVALIED_PARA); }
int VkSetGrabMode(void *cam, uint32_t mode)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && mode > 1) r = ERROR_INVALIED_PARA;
    if (!r) d->grab_mode = (int)mode;
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkRegisterCallBack(void *cam, uint32_t ch, ImageCb cb)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && ch >= NCH) r = ERROR_INVALIED_PARA;
    if (!r) d->s[ch].cb = cb;
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkStartGrab(void *cam, uint32_t timeout, uint32_t ch, void *ctx)
{
    (void)timeout;
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && ch >= NCH) r = ERROR_INVALIED_PARA;
    if (!r && d->s[ch].running) r = ERR_CAMERA_ALREADY_STREAMING;
    if (!r) {
        Stream *s = &d->s[ch];
        while (s->active) pthread_cond_wait(&s->cond, &g_lock);
        int any = 0;
        for (int c = 0; c < NCH; c++) any |= d->s[c].running;
        if (!any) d->st_images = d->st_lost = d->st_err = d->st_seg_lost = d->st_seg_resend = d->st_next_block = 0;
        s->running = s->active = 1;
        s->pending = 0;
        s->ctx = ctx;
        s->blockId = 1;
        StreamArg *a = malloc(sizeof(StreamArg));
        a->d = d;
        a->ch = (int)ch;
        pthread_attr_t attr;
        pthread_attr_init(&attr);
        pthread_attr_setdetachstate(&attr, PTHREAD_CREATE_DETACHED);
        pthread_create(&s->tid, &attr, stream_main, a);
        pthread_attr_destroy(&attr);
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkStopGrab(void *cam, uint32_t ch)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && ch >= NCH) r = ERROR_INVALIED_PARA;
    if (!r && !d->s[ch].running) r = ERR_CAMERA_NOT_STREAMING;
    if (!r) stop_stream(&d->s[ch]);
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkIsGrabbing(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r) {
        r = ERR_CAMERA_NOT_STREAMING;
        for (int c = 0; c < NCH; c++) if (d->s[c].running) r = OK;
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkSetQueueLength(void *cam, uint32_t ch, uint32_t len)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && (ch >= NCH || len == 0 || len > MAXQ)) r = ERROR_INVALIED_PARA;
    if (!r) {
        Stream *s = &d->s[ch];
        while (s->qcount > (int)len) img_free(queue_pop(s));
        s->qcap = (int)len;
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkClearQueue(void *cam, uint32_t ch)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && ch >= NCH) r = ERROR_INVALIED_PARA;
    if (!r) release_queue(&d->s[ch]);
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkGetOneFrame(void *cam, uint32_t ch, uint32_t timeout, uint32_t *image)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && (ch >= NCH || !image)) r = ERROR_INVALIED_PARA;
    if (!r) {
        Stream *s = &d->s[ch];
        struct timespec end;
        clock_gettime(CLOCK_REALTIME, &end);
        end.tv_sec += timeout / 1000;
        end.tv_nsec += (long)(timeout % 1000) * 1000000L;
        if (end.tv_nsec >= 1000000000L) { end.tv_sec++; end.tv_nsec -= 1000000000L; }
        while (s->qcount == 0 && d->connected)
            if (pthread_cond_timedwait(&g_queue_cond, &g_lock, &end) == ETIMEDOUT) break;
        if (s->qcount == 0) r = ERR_TIME_OUT;
        else *image = queue_pop(s);
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
uint32_t VkSnapImage(void *cam, uint32_t timeout, uint32_t ch)
{
    (void)timeout;
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t h = 0;
    if (check_cam(cam, &d) == OK && ch < NCH) h = make_frame(d, ch, d->st_next_block++)->handle;
    pthread_mutex_unlock(&g_lock);
    return h;
}
void VkGetCameraMac(void *cam, uint64_t *mac)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    if (mac) *mac = d ? d->mac : 0;
    pthread_mutex_unlock(&g_lock);
}
#ifdef VB_CONTRACT
typedef uint64_t stat_t;
#else
typedef uint32_t stat_t;
#endif
int VkGetCameraStatistics(void *cam, stat_t *st)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    uint32_t r = !d ? ERROR_INVALIED_HANDLE : !st ? ERROR_INVALIED_PARA : OK;
    if (!r) {
        st[0] = (stat_t)d->st_images;
        st[1] = (stat_t)d->st_lost;
        st[2] = (stat_t)d->st_seg_resend;
        st[3] = (stat_t)d->st_seg_lost;
        st[4] = (stat_t)d->st_last_ts;
        st[5] = (stat_t)d->st_err;
        st[6] = (stat_t)d->st_next_block;
    }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkStartMsgMonitor(void *cam, MsgCb cb, void *ctx)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && d->monitoring) r = ERR_CAMERA_MESSAGE_ALREADY_MONITORING;
    if (!r) { d->mcb = cb; d->mctx = ctx; d->monitoring = 1; }
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
int VkStopMsgMonitor(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (!r && !d->monitoring) r = ERR_CAMERA_MESSAGE_NOT_MONITORING;
    if (!r) d->monitoring = 0;
    pthread_mutex_unlock(&g_lock);
    return (int)r;
}
static uint32_t regs(void *cam, void *buf, int64_t addr, int64_t len, int write)
{
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (r) return r;
    if (!buf || addr < 0 || len < 0 || addr + len > (int64_t)sizeof(d->regs)) return ERROR_INVALIED_PARA;
    if (write) memcpy(d->regs + addr, buf, (size_t)len);
    else memcpy(buf, d->regs + addr, (size_t)len);
    return OK;
}
int VkReadAddressValue(void *cam, void *buf, int64_t addr, int64_t len) { LOCKED(regs(cam, buf, addr, len, 0)); }
int VkWriteAddressValue(void *cam, void *buf, int64_t addr, int64_t len) { LOCKED(regs(cam, buf, addr, len, 1)); }

/* ---- configs: writable features as Name=Value lines ---- */
static uint32_t config_save(void *cam, const char *file)
{
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (r) return r;
    FILE *fp = file ? fopen(file, "w") : NULL;
    if (!fp) return ERR_CONFIG_SAVE_FAILED;
    for (int i = 0; i < d->nf; i++) {
        Feature *f = &d->f[i];
        if (f->access != ACCESS_RW) continue;
        if (f->type == T_INT || f->type == T_BOOL) fprintf(fp, "%s=%lld\n", f->name, (long long)f->iv);
        else if (f->type == T_FLOAT) fprintf(fp, "%s=%.17g\n", f->name, f->dv);
        else if (f->type == T_STRING) fprintf(fp, "%s=%s\n", f->name, f->sv);
        else if (f->type == T_ENUM) fprintf(fp, "%s=%s\n", f->name, f->entries[f->iv]);
    }
    fclose(fp);
    return OK;
}
static uint32_t config_load(void *cam, const char *file)
{
    Device *d;
    uint32_t r = check_cam(cam, &d);
    if (r) return r;
    FILE *fp = file ? fopen(file, "r") : NULL;
    if (!fp) return ERR_CONFIG_LOAD_FAILED;
    char line[512];
    int failed = 0;
    while (fgets(line, sizeof(line), fp)) {
        line[strcspn(line, "\r\n")] = 0;
        char *eq = strchr(line, '=');
        if (!line[0]) continue;
        Feature *f = eq ? (*eq = 0, feat(d, line)) : NULL;
        const char *v = eq ? eq + 1 : "";
        uint32_t e = !f ? ERROR_NOT_FEATURE
                     : f->type == T_INT ? set_int(f, strtoll(v, NULL, 10))
                     : f->type == T_BOOL ? set_bool(f, (uint32_t)strtoul(v, NULL, 10))
                     : f->type == T_FLOAT ? set_float(f, strtod(v, NULL))
                     : f->type == T_STRING ? set_string(f, v)
                     : f->type == T_ENUM ? set_enum_name(f, v) : ERROR_FEATURE_NOT_ACCESS;
        if (e) failed = 1;
    }
    fclose(fp);
    return failed ? ERR_CONFIG_LOAD_HAVE_FAILNODE : OK;
}
int VkConfigSave(void *cam, const char *file) { LOCKED(config_save(cam, file)); }
int VkConfigLoad(void *cam, const char *file) { LOCKED(config_load(cam, file)); }

/* ================= features by name (camera and card handles) ================= */
#define FEATURE_CALL(h, name, body) do { \
        pthread_mutex_lock(&g_lock); Feature *f = NULL; uint32_t r = lookup(h, name, &f); \
        if (!r) { body; } pthread_mutex_unlock(&g_lock); return (int)r; } while (0)

int VkGetFeatureInfo(void *h, const char *name, FEATURETYPEINFO *info)
{
    FEATURE_CALL(h, name, {
        info->type = f->type;
        info->imin = (int32_t)f->imin; info->imax = (int32_t)f->imax; info->istep = (int32_t)f->istep;
        info->dmin = (float)f->dmin; info->dmax = (float)f->dmax; info->dstep = (float)f->dstep;
        info->stringLength = f->type == T_STRING ? (int32_t)sizeof(f->sv) : 0;
    });
}
int VkGetFeatureType(void *h, const char *name, uint32_t *type) { FEATURE_CALL(h, name, *type = (uint32_t)f->type); }
int VkGetFeatureAccessMode(void *h, const char *name, uint32_t *mode) { FEATURE_CALL(h, name, *mode = (uint32_t)f->access); }
int VkGetFeatureIntRange(void *h, const char *name, uint64_t *mn, uint64_t *mx)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_INT, 0))) { *mn = (uint64_t)f->imin; *mx = (uint64_t)f->imax; });
}
int VkGetFeatureIntStep(void *h, const char *name, uint64_t *step)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_INT, 0))) *step = (uint64_t)f->istep);
}
int VkGetFeatureInt(void *h, const char *name, uint64_t *v) { FEATURE_CALL(h, name, if (!(r = want(f, T_INT, 0))) *v = (uint64_t)f->iv); }
int VkSetFeatureInt(void *h, const char *name, uint64_t v) { FEATURE_CALL(h, name, r = set_int(f, (int64_t)v)); }
int VkGetFeatureBoolean(void *h, const char *name, uint32_t *v) { FEATURE_CALL(h, name, if (!(r = want(f, T_BOOL, 0))) *v = (uint32_t)f->iv); }
int VkSetFeatureBoolean(void *h, const char *name, uint32_t v) { FEATURE_CALL(h, name, r = set_bool(f, v)); }
int VkGetFeatureDoubleRange(void *h, const char *name, double *mn, double *mx)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_FLOAT, 0))) { *mn = f->dmin; *mx = f->dmax; });
}
int VkGetFeatureDoubleStep(void *h, const char *name, double *step) { FEATURE_CALL(h, name, if (!(r = want(f, T_FLOAT, 0))) *step = f->dstep); }
int VkGetFeatureDouble(void *h, const char *name, double *v) { FEATURE_CALL(h, name, if (!(r = want(f, T_FLOAT, 0))) *v = f->dv); }
int VkSetFeatureDouble(void *h, const char *name, double v) { FEATURE_CALL(h, name, r = set_float(f, v)); }
int VkGetFeatureMaxLengthString(void *h, const char *name, uint64_t *len)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_STRING, 0))) *len = sizeof(f->sv));
}
int VkGetFeatureString(void *h, const char *name, char *v)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_STRING, 0))) strcpy(v, f->sv));
}
int VkSetFeatureString(void *h, const char *name, const char *v) { FEATURE_CALL(h, name, r = set_string(f, v)); }
/* Camera handles read and write the entry's name (buffer of at least 128 bytes); card handles its number. */
int VkGetFeatureEnum(void *h, const char *name, void *v)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_ENUM, 0))) {
        if (is_card_handle(h)) *(uint32_t *)v = (uint32_t)f->iv;
        else copy_name(v, 128, f->entries[f->iv]);
    });
}
int VkSetFeatureEnum(void *h, const char *name, uintptr_t v)
{
    FEATURE_CALL(h, name, r = is_card_handle(h) ? set_enum_index(f, (uint32_t)v) : set_enum_name(f, (const char *)v));
}
/* A null buffer asks for the count only; otherwise the first n entries are written as 256-byte records. */
static void entry_records(Feature *f, char *buf, int n)
{
    memset(buf, 0, (size_t)n * 256);
    for (int i = 0; i < n; i++) copy_name(buf + i * 256, 256, f->entries[i]);
}
/* *count is the buffer's capacity in records on the way in and the number of entries on the way out. */
int VkGetFeatureEnumArray(void *h, const char *name, char *buf, int32_t *count)
{
    FEATURE_CALL(h, name, if (!(r = want(f, T_ENUM, 0))) {
        if (buf) entry_records(f, buf, *count < f->nentries ? (*count > 0 ? *count : 0) : f->nentries);
        *count = f->nentries;
    });
}
static uint32_t execute(Feature *f)
{
    uint32_t r = want(f, T_CMD, 1);
    if (r) return r;
    Device *d = f->dev;
    int n = strcmp(f->name, "MultiFrameAcquisitionCommand") == 0 || strcmp(f->name, "AcquisitionCmd") == 0
            ? (int)fint(d, "AcquisitionFrameCount") : 1;
    add_pending(d, n);
    if (d->card) add_pending(d->card, n);
    return OK;
}
int VkExecuteFeatureCommand(void *h, const char *name) { FEATURE_CALL(h, name, r = execute(f)); }

/* ================= node tree ================= */
void *VkGetRootNode(void *cam)
{
    pthread_mutex_lock(&g_lock);
    Device *d = dev_of(cam, K_CAMERA);
    pthread_mutex_unlock(&g_lock);
    return d ? &d->root : NULL;
}
#define NODE_CALL(node, body) do { \
        pthread_mutex_lock(&g_lock); Device *d; Feature *f; EntryNode *e; uint32_t r = node_of(node, &d, &f, &e); \
        (void)d; (void)e; if (!r) { body; } pthread_mutex_unlock(&g_lock); return (int)r; } while (0)
#define FEATURE_NODE(node, body) NODE_CALL(node, if (!f || e) r = ERROR_INVALIED_PARA; else { body; })

int VkGetNodeChildren(void *node, void **list, uint32_t *size)
{
    NODE_CALL(node, {
        int n = f ? 0 : d->nf;
        for (int i = 0; list && i < n; i++) list[i] = &d->f[i];
        *size = (uint32_t)n;
    });
}
int VkGetNodeName(void *node, char *name)
{
    NODE_CALL(node, copy_name(name, 256, e ? f->entries[e->idx] : f ? f->name : "Root"));
}
int VkGetNodeDisplayName(void *node, char *name) { return VkGetNodeName(node, name); }
int VkIsFeatureNode(void *node) { NODE_CALL(node, if (!f || e) r = ERROR_INVALIED_PARA); }
int VkGetNodeType(void *node, uint32_t *type) { NODE_CALL(node, *type = e ? T_ENTRY : f ? (uint32_t)f->type : T_CATEGORY); }
int VkGetNodeAccessMode(void *node, uint32_t *mode) { NODE_CALL(node, *mode = f && !e ? (uint32_t)f->access : ACCESS_RO); }
int VkGetNodeVisibility(void *node, uint32_t *vis) { NODE_CALL(node, *vis = 0); }
int VkGetNodeRangeInt(void *node, int64_t *mn, int64_t *mx) { FEATURE_NODE(node, if (!(r = want(f, T_INT, 0))) { *mn = f->imin; *mx = f->imax; }); }
int VkGetNodeStepInt(void *node, uint32_t *step) { FEATURE_NODE(node, if (!(r = want(f, T_INT, 0))) *step = (uint32_t)f->istep); }
int VkGetNodeRangeDouble(void *node, double *mn, double *mx) { FEATURE_NODE(node, if (!(r = want(f, T_FLOAT, 0))) { *mn = f->dmin; *mx = f->dmax; }); }
int VkGetNodeStepDouble(void *node, double *step) { FEATURE_NODE(node, if (!(r = want(f, T_FLOAT, 0))) *step = f->dstep); }
int VkGetNodeMaxLengthString(void *node, int64_t *len) { FEATURE_NODE(node, if (!(r = want(f, T_STRING, 0))) *len = (int64_t)sizeof(f->sv)); }
int VkGetNodeValueInt(void *node, uint64_t *v) { FEATURE_NODE(node, if (!(r = want(f, T_INT, 0))) *v = (uint64_t)f->iv); }
int VkSetNodeValueInt(void *node, uint64_t v) { FEATURE_NODE(node, r = set_int(f, (int64_t)v)); }
int VkGetNodeValueDouble(void *node, double *v) { FEATURE_NODE(node, if (!(r = want(f, T_FLOAT, 0))) *v = f->dv); }
int VkSetNodeValueDouble(void *node, double v) { FEATURE_NODE(node, r = set_float(f, v)); }
int VkGetNodeValueBoolean(void *node, uint32_t *v) { FEATURE_NODE(node, if (!(r = want(f, T_BOOL, 0))) *v = (uint32_t)f->iv); }
int VkSetNodeValueBoolean(void *node, uint32_t v) { FEATURE_NODE(node, r = set_bool(f, v)); }
int VkGetNodeValueString(void *node, char *v) { FEATURE_NODE(node, if (!(r = want(f, T_STRING, 0))) strcpy(v, f->sv)); }
int VkSetNodeValueString(void *node, const char *v) { FEATURE_NODE(node, r = set_string(f, v)); }
#ifdef VB_CONTRACT
/* The VB part reads the current entry's name into a 257-byte buffer. */
int VkGetNodeValueEnum(void *node, char *v) { FEATURE_NODE(node, if (!(r = want(f, T_ENUM, 0))) copy_name(v, 257, f->entries[f->iv])); }
#else
int VkGetNodeValueEnum(void *node, uint32_t *v) { FEATURE_NODE(node, if (!(r = want(f, T_ENUM, 0))) *v = (uint32_t)f->iv); }
#endif
int VkSetNodeValueEnum(void *node, uint32_t v) { FEATURE_NODE(node, r = set_enum_index(f, v)); }
int VKSetNodeValueEnum(void *node, const char *v) { FEATURE_NODE(node, r = set_enum_name(f, v)); }
int VkExecuteNodeValueCommand(void *node) { FEATURE_NODE(node, r = execute(f)); }
int VkGetNodeEnumEntrys(void *node, void *list, uint32_t *size)
{
    FEATURE_NODE(node, if (!(r = want(f, T_ENUM, 0))) {
#ifdef VB_CONTRACT
        if (list) entry_records(f, list, f->nentries);
#else
        for (int i = 0; list && i < f->nentries; i++) ((void **)list)[i] = &f->en[i];
#endif
        *size = (uint32_t)f->nentries;
    });
}
int VkGetNodeEnumEntrySymbolic(void *node, char *name) { NODE_CALL(node, if (!e) r = ERROR_INVALIED_PARA; else copy_name(name, 256, f->entries[e->idx])); }
int VkGetNodeEnumEntryValue(void *node, uint32_t *v) { NODE_CALL(node, if (!e) r = ERROR_INVALIED_PARA; else *v = (uint32_t)e->idx); }

/* ================= images ================= */
int VkGetImageInfo(uint32_t image, IMAGEINFO *info)
{
    pthread_mutex_lock(&g_lock);
    Img *im = img_get(image);
    if (im && info) *info = im->info;
    pthread_mutex_unlock(&g_lock);
    return im ? OK : (int)ERROR_INVALIED_HANDLE;
}
void *VkGetImageBuff(uint32_t image)
{
    pthread_mutex_lock(&g_lock);
    Img *im = img_get(image);
    pthread_mutex_unlock(&g_lock);
    return im ? im->buf : NULL;
}
int VkGetBuffNeed(uint32_t image)
{
    pthread_mutex_lock(&g_lock);
    Img *im = img_get(image);
    pthread_mutex_unlock(&g_lock);
    return im ? im->len : 0;
}
void VkImageRelease(uint32_t image)
{
    pthread_mutex_lock(&g_lock);
    img_free(image);
    pthread_mutex_unlock(&g_lock);
}
/* New image with the source's info and another size and format. */
static Img *derive(Img *src, uint32_t fmt, uint32_t w, uint32_t h)
{
    IMAGEINFO info = src->info;
    info.format = fmt;
    info.width = w;
    info.height = info.actualHeight = h;
    return img_new(&info, (int)(w * h * bytes_per_pixel(fmt)));
}
uint32_t VkUnpack2Image8(uint32_t image)
{
    pthread_mutex_lock(&g_lock);
    Img *src = img_get(image), *dst = NULL;
    uint32_t f = src ? src->info.format : 0;
    int shift = f == PF_MONO10 ? 2 : f == PF_MONO12 ? 4 : f == PF_MONO16 ? 8 : -1;
    if (shift >= 0) {
        dst = derive(src, PF_MONO8, src->info.width, src->info.height);
        for (int i = 0; i < dst->len; i++) {
            unsigned v = (unsigned)src->buf[2 * i] | (unsigned)src->buf[2 * i + 1] << 8;
            dst->buf[i] = (unsigned char)((v >> shift) > 255 ? 255 : v >> shift);
        }
    }
    pthread_mutex_unlock(&g_lock);
    return dst ? dst->handle : 0;
}
/* BayerRG8 to BGR8: each 2x2 cell (R G / G B) gives its colour to its four pixels. */
static uint32_t bayer_decode(uint32_t image, int mirror)
{
    pthread_mutex_lock(&g_lock);
    Img *src = img_get(image), *dst = NULL;
    if (src && src->info.format == PF_BAYER_RG8) {
        uint32_t w = src->info.width, h = src->info.height;
        dst = derive(src, PF_BGR8, w, h);
        for (uint32_t y = 0; y < h; y++)
            for (uint32_t x = 0; x < w; x++) {
                uint32_t x0 = x & ~1u, y0 = y & ~1u;
                uint32_t x1 = x0 + 1 < w ? x0 + 1 : x0, y1 = y0 + 1 < h ? y0 + 1 : y0;
                const unsigned char *s = src->buf;
                unsigned r = s[y0 * w + x0], b = s[y1 * w + x1];
                unsigned g = (s[y0 * w + x1] + s[y1 * w + x0]) / 2;
                unsigned char *p = dst->buf + ((size_t)y * w + (mirror ? w - 1 - x : x)) * 3;
                p[0] = (unsigned char)b; p[1] = (unsigned char)g; p[2] = (unsigned char)r;
            }
    }
    pthread_mutex_unlock(&g_lock);
    return dst ? dst->handle : 0;
}
uint32_t VkAreaBayerRGDecode(uint32_t image) { return bayer_decode(image, 0); }
uint32_t VkLineBayerRGDecode(int32_t isMirror, uint32_t image) { return bayer_decode(image, isMirror != 0); }
/* Averages bx by by neighbouring pixels of a Mono8 or 16-bit mono image. */
static uint32_t binning(uint32_t image, uint32_t bx, uint32_t by)
{
    pthread_mutex_lock(&g_lock);
    Img *src = img_get(image), *dst = NULL;
    uint32_t f = src ? src->info.format : 0;
    if (f == PF_MONO8 || f == PF_MONO10 || f == PF_MONO12 || f == PF_MONO16) {
        int bpp = bytes_per_pixel(f);
        uint32_t w = src->info.width / bx, h = src->info.height / by, sw = src->info.width;
        dst = derive(src, f, w, h);
        for (uint32_t y = 0; y < h; y++)
            for (uint32_t x = 0; x < w; x++) {
                unsigned sum = 0;
                for (uint32_t j = 0; j < by; j++)
                    for (uint32_t i = 0; i < bx; i++) {
                        const unsigned char *p = src->buf + (((size_t)(y * by + j) * sw) + x * bx + i) * bpp;
                        sum += bpp == 2 ? (unsigned)(p[0] | p[1] << 8) : p[0];
                    }
                sum /= bx * by;
                unsigned char *q = dst->buf + ((size_t)y * w + x) * bpp;
                q[0] = (unsigned char)sum;
                if (bpp == 2) q[1] = (unsigned char)(sum >> 8);
            }
    }
    pthread_mutex_unlock(&g_lock);
    return dst ? dst->handle : 0;
}
uint32_t VkBinning2X1(uint32_t image) { return binning(image, 2, 1); }
uint32_t VkBinning2X2(uint32_t image) { return binning(image, 2, 2); }
