/* Stand-in for Windows' user32 and gdi32 on Linux: answers the calls TORTERIO.BeldeTo makes, draws nothing. */
/* Built by win32stub.targets as libtorteriowin32.so; TORTERIO.BeldeTo.dll.config maps user32/gdi32 to it. */
#include <stdint.h>
#include <string.h>
#include <stddef.h>

#define API __attribute__((visibility("default")))

typedef struct { int32_t x, y; } POINT;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { int32_t cx, cy; } SIZE;

/* ---------------------------------------------------------------- user32: no windows are known */

API int32_t GetCursorPos(POINT *p) { if (p) { p->x = 0; p->y = 0; } return 1; }
API void *GetWindow(void *hwnd, uint32_t cmd) { (void)hwnd; (void)cmd; return NULL; }
API void *GetTopWindow(void *hwnd) { (void)hwnd; return NULL; }
API int32_t IsWindowVisible(void *hwnd) { (void)hwnd; return 0; }
API int32_t GetWindowRect(void *hwnd, RECT *r) { (void)hwnd; if (r) memset(r, 0, sizeof *r); return 0; }

/* Writes an empty string of the given character width into buf; returns 0 characters copied. */
static int32_t empty_text(void *buf, int32_t max, size_t width)
{
    if (buf && max > 0) memset(buf, 0, width);
    return 0;
}

API int32_t GetWindowText(void *h, void *buf, int32_t max)  { (void)h; return empty_text(buf, max, 1); }
API int32_t GetWindowTextA(void *h, void *buf, int32_t max) { (void)h; return empty_text(buf, max, 1); }
API int32_t GetWindowTextW(void *h, void *buf, int32_t max) { (void)h; return empty_text(buf, max, 2); }
API int32_t GetWindowTextLength(void *h)  { (void)h; return 0; }
API int32_t GetWindowTextLengthA(void *h) { (void)h; return 0; }
API int32_t GetWindowTextLengthW(void *h) { (void)h; return 0; }
API int32_t GetClassName(void *h, void *buf, int32_t max)  { (void)h; return empty_text(buf, max, 1); }
API int32_t GetClassNameA(void *h, void *buf, int32_t max) { (void)h; return empty_text(buf, max, 1); }
API int32_t GetClassNameW(void *h, void *buf, int32_t max) { (void)h; return empty_text(buf, max, 2); }

/* ---------------------------------------------------------------- gdi32: calls succeed, draw nothing */

API int32_t GetDeviceCaps(void *hdc, int32_t index)
{
    (void)hdc; /* a 96 dpi 1920x1080 screen of 508 mm x 286 mm */
    switch (index) {
    case 4:  return 508;  /* HORZSIZE */
    case 6:  return 286;  /* VERTSIZE */
    case 8:  return 1920; /* HORZRES */
    case 10: return 1080; /* VERTRES */
    case 12: return 32;   /* BITSPIXEL */
    case 14: return 1;    /* PLANES */
    case 88: return 96;   /* LOGPIXELSX */
    case 90: return 96;   /* LOGPIXELSY */
    default: return 0;
    }
}

/* GDI handles are small numbers (from 0x100 up) so they fit in the Int32 the VB code keeps some of them in.
 * Handle h lives in slot (h - 0x100) % MAX_OBJS; the counter wraps, so old handles are eventually reused. */
enum { KIND_FREE = 0, KIND_FONT, KIND_BRUSH, KIND_PEN, KIND_DC };
#define FIRST_HANDLE 0x100u
#define MAX_OBJS 4096u
#define MAX_DCS 256

static struct { uintptr_t handle; int kind; int32_t height; } objs[MAX_OBJS];
static uintptr_t next_handle = FIRST_HANDLE;

static void *new_handle(int kind, int32_t height)
{
    uintptr_t h = next_handle++;
    if (next_handle >= FIRST_HANDLE + MAX_OBJS) next_handle = FIRST_HANDLE;
    unsigned slot = (unsigned)((h - FIRST_HANDLE) % MAX_OBJS);
    objs[slot].handle = h;
    objs[slot].kind = kind;
    objs[slot].height = height;
    return (void *)h;
}

/* The table entry of a live handle we made, or -1 for anything else. */
static int find_obj(void *obj)
{
    uintptr_t h = (uintptr_t)obj;
    if (h < FIRST_HANDLE || h >= FIRST_HANDLE + MAX_OBJS) return -1;
    unsigned slot = (unsigned)(h - FIRST_HANDLE);
    return (objs[slot].kind != KIND_FREE && objs[slot].handle == h) ? (int)slot : -1;
}

/* The font selected into each device context seen (hdc values may be any pointer). */
static struct { void *hdc; void *font; } dcs[MAX_DCS];
static int dc_count;

static int find_dc(void *hdc, int create)
{
    for (int i = 0; i < dc_count; i++)
        if (dcs[i].hdc == hdc) return i;
    if (!create) return -1;
    int i = dc_count < MAX_DCS ? dc_count++ : (int)((uintptr_t)hdc % MAX_DCS); /* full: reuse a slot */
    dcs[i].hdc = hdc;
    dcs[i].font = NULL;
    return i;
}

/* Height of the font selected into hdc, 16 when none is known. */
static int32_t font_height(void *hdc)
{
    int d = find_dc(hdc, 0);
    int o = d < 0 ? -1 : find_obj(dcs[d].font);
    return (o >= 0 && objs[o].kind == KIND_FONT) ? objs[o].height : 16;
}

#define CREATEFONT_ARGS int32_t nHeight, int32_t nWidth, int32_t nEscapement, int32_t nOrientation, \
    int32_t fnWeight, uint32_t italic, uint32_t underline, uint32_t strikeout, int32_t charset,      \
    uint32_t outPrecision, uint32_t clipPrecision, uint32_t quality, uint32_t pitchAndFamily

static void *make_font(int32_t nHeight)
{
    int32_t h = nHeight < 0 ? -nHeight : nHeight;
    return new_handle(KIND_FONT, h < 1 ? 1 : h);
}

API void *CreateFontA(CREATEFONT_ARGS, const char *face) { (void)face; return make_font(nHeight); }
API void *CreateFont(CREATEFONT_ARGS, const char *face)  { (void)face; return make_font(nHeight); }
API void *CreateFontW(CREATEFONT_ARGS, const void *face) { (void)face; return make_font(nHeight); }

API void *CreateSolidBrush(uint32_t color) { (void)color; return new_handle(KIND_BRUSH, 0); }
API void *CreatePen(int32_t style, int32_t width, uint32_t color) { (void)style; (void)width; (void)color; return new_handle(KIND_PEN, 0); }
API void *CreateCompatibleDC(void *hdc) { (void)hdc; return new_handle(KIND_DC, 0); }

/* Fonts are tracked per hdc and the previous one is returned; other objects return NULL. */
API void *SelectObject(void *hdc, void *obj)
{
    int o = find_obj(obj);
    if (o < 0 || objs[o].kind != KIND_FONT) return NULL;
    int d = find_dc(hdc, 1);
    void *prev = dcs[d].font;
    dcs[d].font = obj;
    return prev;
}

API int32_t DeleteObject(void *obj)
{
    int o = find_obj(obj);
    if (o >= 0) objs[o].kind = KIND_FREE;
    return 1;
}

API int32_t DeleteDC(void *hdc)
{
    int d = find_dc(hdc, 0);
    if (d >= 0) dcs[d] = dcs[--dc_count]; /* forget its selected font */
    DeleteObject(hdc);
    return 1;
}

/* Text is measured as len characters of half the font height each. */
static int32_t extent(void *hdc, int32_t len, SIZE *size)
{
    if (size) {
        int32_t cy = font_height(hdc), w = cy / 2;
        size->cy = cy;
        size->cx = (len > 0 ? len : 0) * (w > 1 ? w : 1);
    }
    return 1;
}

API int32_t GetTextExtentPoint32W(void *hdc, const uint16_t *s, int32_t len, SIZE *size) { (void)s; return extent(hdc, len, size); }
API int32_t GetTextExtentPoint32A(void *hdc, const char *s, int32_t len, SIZE *size)     { (void)s; return extent(hdc, len, size); }
API int32_t GetTextExtentPoint32(void *hdc, const char *s, int32_t len, SIZE *size)      { (void)s; return extent(hdc, len, size); }

API int32_t TextOutW(void *hdc, int32_t x, int32_t y, const void *s, int32_t len) { (void)hdc; (void)x; (void)y; (void)s; (void)len; return 1; }
API int32_t TextOutA(void *hdc, int32_t x, int32_t y, const void *s, int32_t len) { (void)hdc; (void)x; (void)y; (void)s; (void)len; return 1; }
API int32_t TextOut(void *hdc, int32_t x, int32_t y, const void *s, int32_t len)  { (void)hdc; (void)x; (void)y; (void)s; (void)len; return 1; }

/* Paths: nothing is recorded, so GetPath finds no points. */
API int32_t BeginPath(void *hdc)   { (void)hdc; return 1; }
API int32_t EndPath(void *hdc)     { (void)hdc; return 1; }
API int32_t FlattenPath(void *hdc) { (void)hdc; return 1; }
API int32_t GetPath(void *hdc, void *pts, void *types, int32_t n) { (void)hdc; (void)pts; (void)types; (void)n; return 0; }
API int32_t PolyPolygon(void *hdc, void *pts, void *counts, int32_t n) { (void)hdc; (void)pts; (void)counts; (void)n; return 1; }

API int32_t BitBlt(void *hdcDest, int32_t x, int32_t y, int32_t w, int32_t h, void *hdcSrc, int32_t x1, int32_t y1, uint32_t rop)
{
    (void)hdcDest; (void)x; (void)y; (void)w; (void)h; (void)hdcSrc; (void)x1; (void)y1; (void)rop;
    return 1;
}

/* Device context state: accepted and forgotten. */
API int32_t SetBkMode(void *hdc, int32_t mode)         { (void)hdc; (void)mode; return 1; }
API uint32_t SetTextColor(void *hdc, uint32_t color)   { (void)hdc; (void)color; return 0; }
API uint32_t SetTextAlign(void *hdc, uint32_t mode)    { (void)hdc; (void)mode; return 0; }
API int32_t SetGraphicsMode(void *hdc, int32_t mode)   { (void)hdc; (void)mode; return 1; }
API int32_t SetMapMode(void *hdc, int32_t mode)        { (void)hdc; (void)mode; return 1; }
API int32_t SetWorldTransform(int32_t hdc, const void *xform) { (void)hdc; (void)xform; return 1; } /* hdc is Int32 in the VB */
API int32_t ModifyWorldTransform(void *hdc, const void *xform, uint32_t mode) { (void)hdc; (void)xform; (void)mode; return 1; }
API int32_t SelectClipRgn(void *hdc, void *rgn)        { (void)hdc; (void)rgn; return 1; }
API int32_t MoveToEx(void *hdc, int32_t x, int32_t y, void *pt) { (void)hdc; (void)x; (void)y; (void)pt; return 1; }
API int32_t LineTo(void *hdc, int32_t x, int32_t y)    { (void)hdc; (void)x; (void)y; return 1; }
API int32_t LPtoDP(void *hdc, void *pts, int32_t n)    { (void)hdc; (void)pts; (void)n; return 1; }
API int32_t SetWindowExtEx(void *hdc, int32_t x, int32_t y, void *sz)   { (void)hdc; (void)x; (void)y; (void)sz; return 1; }
API int32_t SetViewportExtEx(void *hdc, int32_t x, int32_t y, void *sz) { (void)hdc; (void)x; (void)y; (void)sz; return 1; }

/* TEXTMETRIC: only tmHeight (the first field) is filled in. TEXTMETRICW is 60 bytes, TEXTMETRICA 56;
 * Mono marshals CharSet.Auto chars as one byte, so the plain name gets the 56-byte A layout. */
static int32_t text_metrics(void *hdc, void *tm, size_t bytes)
{
    if (tm) {
        int32_t h = font_height(hdc);
        memset(tm, 0, bytes);
        memcpy(tm, &h, sizeof h);
    }
    return 1;
}

API int32_t GetTextMetrics(void *hdc, void *tm)  { return text_metrics(hdc, tm, 56); }
API int32_t GetTextMetricsA(void *hdc, void *tm) { return text_metrics(hdc, tm, 56); }
API int32_t GetTextMetricsW(void *hdc, void *tm) { return text_metrics(hdc, tm, 60); }

/* Regions: every region is empty. */
API int32_t PtInRegion(void *rgn, int32_t x, int32_t y) { (void)rgn; (void)x; (void)y; return 0; }
API int32_t GetRgnBox(void *rgn, RECT *r) { (void)rgn; if (r) memset(r, 0, sizeof *r); return 1; /* NULLREGION */ }
