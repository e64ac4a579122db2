/* Stand-in for twain_32.dll, the TWAIN source manager, with one flatbed source behind it: a
   device's driver that is not to be had here. It answers the triplets that Twain sends, laid out
   as Twain's structures are, and scans a US Letter glass whose pixels are computed from their
   place on it: a gradient with a dark disc centred one inch from the top left corner. */
#include <math.h>
#include <stdint.h>
#include <string.h>
#include <time.h>

void *GlobalAlloc(int32_t flags, int32_t bytes);

enum { DG_CONTROL = 1, DG_IMAGE = 2 };
enum { DAT_CAPABILITY = 1, DAT_EVENT = 2, DAT_IDENTITY = 3, DAT_PARENT = 4, DAT_PENDINGXFERS = 5,
       DAT_USERINTERFACE = 9, DAT_IMAGELAYOUT = 0x102, DAT_IMAGENATIVEXFER = 0x104 };
enum { MSG_GET = 1, MSG_SET = 6, MSG_XFERREADY = 0x101, MSG_OPENDSM = 0x301, MSG_CLOSEDSM = 0x302,
       MSG_OPENDS = 0x401, MSG_CLOSEDS = 0x402, MSG_USERSELECT = 0x403, MSG_DISABLEDS = 0x501,
       MSG_ENABLEDS = 0x502, MSG_PROCESSEVENT = 0x601, MSG_ENDXFER = 0x701 };
enum { TWRC_SUCCESS, TWRC_FAILURE, TWRC_CHECKSTATUS, TWRC_DSEVENT = 4, TWRC_NOTDSEVENT, TWRC_XFERDONE };
enum { CAP_XFERCOUNT = 1, CAP_INDICATORS = 0x100B, CAP_UICONTROLLABLE = 0x100E, ICAP_PIXELTYPE = 0x101,
       ICAP_UNITS = 0x102, ICAP_XRESOLUTION = 0x1118, ICAP_YRESOLUTION = 0x1119, ICAP_BITDEPTH = 0x112B };
enum { TWON_ONEVALUE = 5, TWTY_BOOL = 6, TWPT_BW = 0, TWPT_GRAY, TWPT_RGB, TWUN_PIXELS = 5 };

#define GLASS_WIDTH 8.5
#define GLASS_HEIGHT 11.0
#define SCAN_SECONDS 0.3

typedef struct { int16_t MajorNum, MinorNum, Language, Country; char Info[34]; } TW_VERSION;
typedef struct {
    void *id;
    TW_VERSION Version;
    int16_t ProtocolMajor, ProtocolMinor, SupportedGroups1, SupportedGroups2;
    char Manufacturer[34], ProductFamily[34], ProductName[34];
} TW_IDENTITY;
typedef struct { uint16_t Cap, ConType; void *hContainer; } TW_CAPABILITY;
typedef struct { int16_t ItemType, Item1; uint16_t Item2; } TW_ONEVALUE;
typedef struct { int16_t Whole; uint16_t Frac; } TW_FIX32;
typedef struct { TW_FIX32 Left, Top, Right, Bottom; } TW_FRAME;
typedef struct { TW_FRAME Frame; int32_t DocumentNumber, PageNumber, FrameNumber; } TW_IMAGELAYOUT;
typedef struct { int16_t ShowUI, ModalUI; void *hParent; } TW_USERINTERFACE;
typedef struct { void *pEvent; int16_t TWMessage; } TW_EVENT;
typedef struct { int16_t Count, Reserved1, Reserved2; } TW_PENDINGXFERS;
typedef struct {
    int32_t biSize, biWidth, biHeight; int16_t biPlanes, biBitCount;
    int32_t biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant;
} BITMAPINFOHEADER;

static const TW_IDENTITY source = { (void *)1, { 1, 0, 13, 1, "1.0" }, 1, 9, DG_IMAGE | DG_CONTROL, 0,
                                    "Normedex stand-in", "Flatbed", "Stand-in Flatbed Scanner" };
static const int depths[] = { 1, 8, 24 };
static int dsm_open, ds_open, enabled, ready;
static int unit, pixel_type;
static double xres, yres, left, top, right, bottom; /* the frame in inches */
static struct timespec enabled_at;

static double seconds_since(const struct timespec *t)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (now.tv_sec - t->tv_sec) + (now.tv_nsec - t->tv_nsec) / 1e9;
}

/* Units of the current kind in one inch, across (x) or down the glass. */
static double per_inch(int x)
{
    static const double factors[] = { 1, 2.54, 6, 72, 1440 };
    return unit == TWUN_PIXELS ? (x ? xres : yres) : factors[unit];
}

static double from_fix32(TW_FIX32 f) { return f.Whole + f.Frac / 65536.0; }

static TW_FIX32 to_fix32(double v)
{
    TW_FIX32 f;
    f.Whole = (int16_t)floor(v);
    f.Frac = (uint16_t)((v - floor(v)) * 65536.0);
    return f;
}

static void reset_source(void)
{
    unit = 0; pixel_type = TWPT_RGB; xres = yres = 50;
    left = top = 0; right = GLASS_WIDTH; bottom = GLASS_HEIGHT;
    enabled = ready = 0;
}

static int16_t identity(int32_t msg, TW_IDENTITY *id)
{
    if (!dsm_open) return TWRC_FAILURE;
    switch (msg) {
    case MSG_OPENDS:
        if (id->id && id->id != source.id) return TWRC_FAILURE;
        *id = source;
        reset_source();
        ds_open = 1;
        return TWRC_SUCCESS;
    case MSG_CLOSEDS:
        ds_open = enabled = 0;
        return TWRC_SUCCESS;
    case MSG_USERSELECT:
        *id = source;
        return TWRC_SUCCESS;
    }
    return TWRC_FAILURE;
}

static int16_t capability(int32_t msg, TW_CAPABILITY *cap)
{
    TW_ONEVALUE *value = cap->hContainer;
    if (msg == MSG_GET && cap->Cap == CAP_UICONTROLLABLE) {
        value = GlobalAlloc(0x42, sizeof *value);
        value->ItemType = TWTY_BOOL;
        value->Item1 = 1;
        cap->ConType = TWON_ONEVALUE;
        cap->hContainer = value;
        return TWRC_SUCCESS;
    }
    if (msg != MSG_SET || !value) return TWRC_FAILURE;
    switch (cap->Cap) {
    case CAP_INDICATORS:
        return TWRC_SUCCESS;
    case CAP_XFERCOUNT:
        return value->Item1 == -1 || value->Item1 >= 1 ? TWRC_SUCCESS : TWRC_FAILURE;
    case ICAP_UNITS:
        if (value->Item1 < 0 || value->Item1 > TWUN_PIXELS) return TWRC_FAILURE;
        unit = value->Item1;
        return TWRC_SUCCESS;
    case ICAP_XRESOLUTION:
    case ICAP_YRESOLUTION: {
        double res = value->Item1 + value->Item2 / 65536.0;
        if (res <= 0) return TWRC_FAILURE;
        *(cap->Cap == ICAP_XRESOLUTION ? &xres : &yres) = res;
        return TWRC_SUCCESS;
    }
    case ICAP_PIXELTYPE:
        if (value->Item1 < TWPT_BW || value->Item1 > TWPT_RGB) return TWRC_FAILURE;
        pixel_type = value->Item1;
        return TWRC_SUCCESS;
    case ICAP_BITDEPTH:
        return value->Item1 == depths[pixel_type] ? TWRC_SUCCESS : TWRC_FAILURE;
    }
    return TWRC_FAILURE;
}

static int16_t image_layout(int32_t msg, TW_IMAGELAYOUT *layout)
{
    double l, t, r, b, asked[4];
    if (msg == MSG_GET) {
        layout->Frame.Left = to_fix32(left * per_inch(1));
        layout->Frame.Top = to_fix32(top * per_inch(0));
        layout->Frame.Right = to_fix32(right * per_inch(1));
        layout->Frame.Bottom = to_fix32(bottom * per_inch(0));
        layout->DocumentNumber = layout->PageNumber = layout->FrameNumber = 1;
        return TWRC_SUCCESS;
    }
    if (msg != MSG_SET) return TWRC_FAILURE;
    asked[0] = from_fix32(layout->Frame.Left) / per_inch(1);
    asked[1] = from_fix32(layout->Frame.Top) / per_inch(0);
    asked[2] = from_fix32(layout->Frame.Right) / per_inch(1);
    asked[3] = from_fix32(layout->Frame.Bottom) / per_inch(0);
    l = fmax(0, asked[0]); t = fmax(0, asked[1]);
    r = fmin(GLASS_WIDTH, asked[2]); b = fmin(GLASS_HEIGHT, asked[3]);
    if (r <= l || b <= t) return TWRC_FAILURE;
    left = l; top = t; right = r; bottom = b;
    return l != asked[0] || t != asked[1] || r != asked[2] || b != asked[3] ? TWRC_CHECKSTATUS : TWRC_SUCCESS;
}

/* Grey level of the glass at (x, y) inches; the colour image takes its red and green from the place. */
static int grey_at(double x, double y)
{
    if ((x - 1) * (x - 1) + (y - 1) * (y - 1) < 0.25) return 0;
    return (int)(255 * (x / GLASS_WIDTH + y / GLASS_HEIGHT) / 2);
}

static void *native_image(void)
{
    int width = (int)lround((right - left) * xres), height = (int)lround((bottom - top) * yres);
    int bits = depths[pixel_type], colours = pixel_type == TWPT_BW ? 2 : pixel_type == TWPT_GRAY ? 256 : 0;
    int stride = (width * bits + 31) / 32 * 4, i, row, col;
    BITMAPINFOHEADER *header = GlobalAlloc(0x42, sizeof *header + colours * 4 + stride * height);
    uint8_t *palette = (uint8_t *)(header + 1), *pixels = palette + colours * 4;

    header->biSize = sizeof *header;
    header->biWidth = width;
    header->biHeight = height;
    header->biPlanes = 1;
    header->biBitCount = bits;
    header->biSizeImage = stride * height;
    header->biXPelsPerMeter = (int32_t)lround(xres / 0.0254);
    header->biYPelsPerMeter = (int32_t)lround(yres / 0.0254);
    header->biClrUsed = 0; /* 0: the full palette of 2 or 256 entries, or none at 24 bits */
    for (i = 0; i < colours; i++) /* entry 0 black, the last white */
        memset(palette + i * 4, i * 255 / (colours - 1), 3);
    for (row = 0; row < height; row++) {
        uint8_t *line = pixels + (height - 1 - row) * stride;
        double y = top + (row + 0.5) / yres;
        for (col = 0; col < width; col++) {
            double x = left + (col + 0.5) / xres;
            int grey = grey_at(x, y);
            if (pixel_type == TWPT_BW) {
                if (grey >= 128) line[col / 8] |= 0x80 >> (col % 8);
            } else if (pixel_type == TWPT_GRAY) {
                line[col] = grey;
            } else {
                line[col * 3] = grey ? 128 : 0;
                line[col * 3 + 1] = grey ? (uint8_t)(255 * y / GLASS_HEIGHT) : 0;
                line[col * 3 + 2] = grey ? (uint8_t)(255 * x / GLASS_WIDTH) : 0;
            }
        }
    }
    return header;
}

int16_t DSM_Entry(TW_IDENTITY *origin, void *dest, int32_t dg, int32_t dat, int32_t msg, void *data)
    __asm__("\"#1\"");

int16_t DSM_Entry(TW_IDENTITY *origin, void *dest, int32_t dg, int32_t dat, int32_t msg, void *data)
{
    if (dg == DG_CONTROL && dat == DAT_PARENT) {
        if (msg != MSG_OPENDSM && msg != MSG_CLOSEDSM) return TWRC_FAILURE;
        dsm_open = msg == MSG_OPENDSM;
        return TWRC_SUCCESS;
    }
    if (dg == DG_CONTROL && dat == DAT_IDENTITY) return identity(msg, data);
    if (!ds_open) return TWRC_FAILURE;
    if (dg == DG_CONTROL && dat == DAT_CAPABILITY) return capability(msg, data);
    if (dg == DG_IMAGE && dat == DAT_IMAGELAYOUT) return image_layout(msg, data);
    if (dg == DG_CONTROL && dat == DAT_USERINTERFACE) {
        if (msg != MSG_ENABLEDS && msg != MSG_DISABLEDS) return TWRC_FAILURE;
        enabled = msg == MSG_ENABLEDS; /* with ShowUI or without, the source scans at once */
        ready = 0;
        clock_gettime(CLOCK_MONOTONIC, &enabled_at);
        return TWRC_SUCCESS;
    }
    if (dg == DG_CONTROL && dat == DAT_EVENT && msg == MSG_PROCESSEVENT) {
        if (!enabled || ready || seconds_since(&enabled_at) < SCAN_SECONDS) return TWRC_NOTDSEVENT;
        ready = 1;
        ((TW_EVENT *)data)->TWMessage = MSG_XFERREADY;
        return TWRC_DSEVENT;
    }
    if (dg == DG_IMAGE && dat == DAT_IMAGENATIVEXFER && msg == MSG_GET) {
        if (!ready) return TWRC_FAILURE;
        *(void **)data = native_image();
        return TWRC_XFERDONE;
    }
    if (dg == DG_CONTROL && dat == DAT_PENDINGXFERS && msg == MSG_ENDXFER) {
        ready = 0;
        ((TW_PENDINGXFERS *)data)->Count = 0;
        return TWRC_SUCCESS;
    }
    return TWRC_FAILURE;
}
