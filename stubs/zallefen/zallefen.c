/*
 * Stand-in for ZALLEFEN.DLL, the native imaging and check-reading library that FenvoRo wraps.
 * The real library cannot be had; this file holds only the amp* functions that src/ calls,
 * each doing plain work computed from its inputs. It is built into libzallefen.so by
 * stubs/zallefen/zallefen.targets.
 *
 * What it does for real: the image store (1-bit packed MSB first with 1 = black, 8-bit grey
 * with 0 = black, 32-bit BGRA), netpbm files and buffers (P1 P2 P4 P5 P6 in, P4 P5 P6 out),
 * packed DIBs, a process-wide clipboard, depth conversions, thresholds, scaling, rotation,
 * filters, run and quality statistics.
 * What it only stands in for: recognition. An image carries "printed fields" (KIND, rectangle,
 * ANGLE, TEXT), kept in netpbm comment lines "# field KIND X Y DX DY ANGLE TEXT" and added by
 * ampAnnotateImage; the readers report those fields. A '~' before a character marks it
 * smudged (confidence 40, others 100). No licence is ever granted.
 *
 * Choices where the callers are silent:
 * - a created image's window is its whole allocation; max width is rounded up to a multiple of 8.
 * - ampScaleImage: nearest neighbour from the source window to the given size; a 1-bit
 *   destination takes grey values below the threshold argument (0 meaning 128) as black.
 * - ampScaleWidthResolution: width = inches x X resolution, height keeps the aspect ratio
 *   scaled by Y/X resolution; the result carries the given resolutions.
 * - ampGrayMirrorImage: axis 88 ('X') flips rows, 89 ('Y') flips columns, other values 47.
 * - ampGrayQuickScaleImage: nearest neighbour into the destination's window size, 8-bit.
 * - ampDynamicThreshold: black below max(mean x (1 - PCS), black threshold); histogram and
 *   low-pass flags are not used. ampThresholdImage: black below the threshold (0 meaning 128).
 * - ampGrayAdaptiveThreshold: black where darker than the mean of a 15 x 15 (style 0) or
 *   31 x 31 (other styles) neighbourhood less 8. Grey process 19: black where darker than 128
 *   or differing from the right or lower neighbour by more than 64.
 * - ampFilterImage "major": subcode 200 looks at the 4 edge neighbours, 201 the 8 neighbours,
 *   202 the 24 of a 5 x 5 square; a black pixel stays black when more than the threshold of
 *   its neighbours are black, a white one turns black when more than half are.
 * - ampConvertImage flags are not used: the destination's depth decides the conversion.
 * - ampAnnotateImage takes its rectangle relative to the window.
 * - ampReadOCR region: columns RoiX + RoiLeftOffset .. + RoiDX, rows from RoiY + RoiTopOffset
 *   above the window's bottom edge up by RoiDY.
 * - camera and scanner reads ignore their option strings; a front image with no code line
 *   gives MICR OK 0 and status 0.
 * - remittance reads return 67 only when neither a code line nor a remit field is found.
 * - vote: a character the hardware line lacks, or a differing one, keeps the read character
 *   with confidence 3. IRD votes work as MICR votes.
 * - coupon: a maximum length of 0 means no maximum; the result arrays must hold the text and
 *   its terminating zero.
 */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))
#define MAXSTRING 304
#define CODEMAX 17
#define MAXMICRLEN 120

enum { OK = 0, E_NOIMAGE = 3, E_WRITE = 22, E_SMALL = 24, E_DEPTH = 29, E_ARG = 47,
       E_NOREAD = 67, E_TYPE = 71, E_NOFILE = 96, E_LICENCE = 104 };

/* ------------------------------------------------------------ structures shared with VB */
typedef struct { int iLeft, iTop, iRight, iBottom; } ampRECT;
typedef struct { int ulcX, ulcY, urcX, urcY, llcX, llcY, lrcX, lrcY; } ampQUAD;
typedef struct {
    unsigned char infile[MAXSTRING], outfile[MAXSTRING], translator[CODEMAX];
    int Dorepair, DoImageRepair, Do180, UseTranslator, NoBlanks, Code, MinCon, NoRules, Rules,
        MaxTime, StartTime, Resolution, iFilter;
    double Skew;
    int DoneRepair, Done180, lastchar;
    unsigned char resultchar[MAXMICRLEN], bestchar[MAXMICRLEN];
    int percent[MAXMICRLEN], char_x[MAXMICRLEN];
    unsigned char check[MAXMICRLEN], epc[MAXMICRLEN], route[MAXMICRLEN], account[MAXMICRLEN],
        amount[MAXMICRLEN];
} ampMICRINFO;
typedef struct {
    int Code, Singleline, MinCon, Roi, RoiX, RoiY, RoiTopOffset, RoiLeftOffset, RoiDX, RoiDY, lastchar;
    unsigned char resultchar[MAXMICRLEN];
    int char_x[MAXMICRLEN], char_y[MAXMICRLEN], char_dx[MAXMICRLEN], char_dy[MAXMICRLEN];
} ampOCRINFO;
typedef struct { int BlackEdges, Rotate, Resolution; double SkewDetected; } ampPrepInfo;
typedef struct {
    int nMicrXRoi, nMicrYRoi, nMicrDXRoi, nMicrDYRoi;
    int f[3][5]; /* amount, date, check number: x, y, dx, dy, confidence */
    unsigned char text[6][MAXMICRLEN]; /* amount, alt, date, alt, check number, alt */
} ampCARINFO;
typedef struct {
    int MICROK, MICRCONF, IMAGESOK, IMG2DARK, IMG2LIGHT, IMGNOTSIZE, REARMISSING, FRONTMISSING;
    unsigned char AUXONUS[MAXMICRLEN], ROUTE[MAXMICRLEN], ONUS[MAXMICRLEN];
} ampCameraRes;
typedef struct {
    ampCameraRes r;
    int ORIENTATION, ORIGINX, ORIGINY, CHECKWIDTH, CHECKHEIGHT, nResX, nResY, nSpare[5];
} ampCameraRes2;
typedef struct {
    int nCornerSampleXSize, nCornerSampleYSize, nBlackBorders, nStreakDensity, nXPixelSize,
        nYPixelSize, nXRes, nYRes;
    uint32_t dwTotalG4Length;
    double dblTotalSkew;
    uint32_t dwSpeckleCount, dwStreakCount, dwPeakRunLength;
    double dblAvgRunLength, dblBlackDensity;
} ampQUALITYINFO;
typedef struct {
    int nEngineVersion, nInputStyle, nCheckStyle, nEstDPI, nPayerRegionCount, nPayeeRegionCount;
    int micr[4];
    int region[3][5]; /* payer, payee, signature: x, y, dx, dy, confidence */
} ampREDACTINFO;
typedef struct { int nMinWidth, nMaxWidth, nTotalBlackPixels, nTotalBlackRuns; } ampRUNSINFO;
typedef struct {
    double Width, height;
    uint32_t SymbologyMask;
    int Orientation, Quality, DoChecksum, iFilter, PrLarge, PrMedium, PrSmall, Number, Length,
        Fixed, iPartial, MaxBars, MaxAscii, MaxTime, ForceResolution, StartTime;
} ampBarArgs;
typedef struct {
    char *pText;
    int Symbology, X, Y, dx, dy, Angle, ConfValue, iPartial, TextOffset, TextLen;
} ampBarOut;
typedef struct { int BarsRead, PartialsRead, TestedBarComponents; } ampBarPageInfo;
typedef struct { int TextLen, Symbology, Reversed, rotated, ConfValue, Check1, Check2, dx, dy, X, Y; } ampBarCodeInfo;
typedef struct { int check, route, account, amount; } ampFIELDCONFIDENCE;

/* ------------------------------------------------------------ images and printed fields */
typedef struct { char kind[16]; int x, y, dx, dy, angle; char text[128]; } field;
typedef struct {
    unsigned char *pix;
    int depth, maxw, maxh, w, h, left, top, xres, yres, nfields;
    field *fields;
} image;

static char g_tracefile[MAXSTRING];
static int g_trace;
static image *g_clipboard;

static int T(const char *name, int st)
{
    if (g_trace && g_tracefile[0]) {
        FILE *f = fopen(g_tracefile, "a");
        if (f) { fprintf(f, "%s -> %d\n", name, st); fclose(f); }
    }
    return st;
}
#define RET(st) return T(__func__, (st))

static char *dupstr(const char *s)
{
    char *d = malloc(strlen(s) + 1);
    strcpy(d, s);
    return d;
}
/* a ByRef String output: the runtime frees what is stored here */
static void setstr(char **out, const char *s)
{
    if (!out) return;
    free(*out);
    *out = dupstr(s);
}

static int pitch(const image *m) { return m->depth == 1 ? m->maxw / 8 : m->depth == 8 ? m->maxw : m->maxw * 4; }

static void img_alloc(image *m, int depth, int maxw, int maxh)
{
    free(m->pix);
    if (maxw < 0) maxw = 0;
    if (maxh < 0) maxh = 0;
    m->depth = depth;
    m->maxw = (maxw + 7) / 8 * 8;
    m->maxh = maxh;
    m->w = maxw; m->h = maxh; m->left = m->top = 0;
    size_t n = (size_t)pitch(m) * m->maxh;
    m->pix = malloc(n ? n : 1);
    memset(m->pix, depth == 1 ? 0 : 255, n);
}

static image *img_new(int depth, int maxw, int maxh)
{
    image *m = calloc(1, sizeof(image));
    m->xres = m->yres = 200;
    img_alloc(m, depth, maxw, maxh);
    return m;
}

static void img_clear_fields(image *m) { free(m->fields); m->fields = NULL; m->nfields = 0; }

static void img_free(image *m)
{
    if (!m) return;
    free(m->pix);
    free(m->fields);
    free(m);
}

/* grey value 0..255 at an allocation position; outside is white */
static int gv(const image *m, int x, int y)
{
    if (x < 0 || y < 0 || x >= m->maxw || y >= m->maxh) return 255;
    const unsigned char *row = m->pix + (size_t)y * pitch(m);
    if (m->depth == 1) return (row[x >> 3] & (0x80 >> (x & 7))) ? 0 : 255;
    if (m->depth == 8) return row[x];
    return (row[4 * x] + row[4 * x + 1] + row[4 * x + 2]) / 3;
}

static void sv(image *m, int x, int y, int g, int thr)
{
    if (x < 0 || y < 0 || x >= m->maxw || y >= m->maxh) return;
    unsigned char *row = m->pix + (size_t)y * pitch(m);
    if (m->depth == 1) {
        if (g < thr) row[x >> 3] |= (0x80 >> (x & 7));
        else row[x >> 3] &= ~(0x80 >> (x & 7));
    } else if (m->depth == 8) {
        row[x] = (unsigned char)g;
    } else {
        row[4 * x] = row[4 * x + 1] = row[4 * x + 2] = (unsigned char)g;
        row[4 * x + 3] = 255;
    }
}

static int black(const image *m, int x, int y) { return gv(m, x, y) < 128; }

static void add_field(image *m, const field *f)
{
    m->fields = realloc(m->fields, sizeof(field) * (m->nfields + 1));
    m->fields[m->nfields++] = *f;
}

/* moves the contents of t into d and frees t */
static void img_take(image *d, image *t)
{
    free(d->pix);
    free(d->fields);
    *d = *t;
    free(t);
}

static image *img_dup(const image *s)
{
    image *d = malloc(sizeof(image));
    *d = *s;
    size_t n = (size_t)pitch(s) * s->maxh;
    d->pix = malloc(n ? n : 1);
    memcpy(d->pix, s->pix, n);
    d->fields = NULL;
    if (s->nfields) {
        d->fields = malloc(sizeof(field) * s->nfields);
        memcpy(d->fields, s->fields, sizeof(field) * s->nfields);
    }
    return d;
}

/* the whole allocation converted to another depth; window, resolution and fields kept */
static image *img_convert(const image *s, int depth, int thr)
{
    image *d = img_new(depth, s->maxw, s->maxh);
    for (int y = 0; y < s->maxh; y++)
        for (int x = 0; x < s->maxw; x++) sv(d, x, y, gv(s, x, y), thr);
    d->w = s->w; d->h = s->h; d->left = s->left; d->top = s->top;
    d->xres = s->xres; d->yres = s->yres;
    for (int i = 0; i < s->nfields; i++) add_field(d, &s->fields[i]);
    return d;
}

/* fields moved the way a window pixel (x, y) moves to (mx(x, y), my(x, y)) */
typedef void (*mapfn)(int x, int y, int dx, int dy, const void *ctx, int *ox, int *oy, int *odx, int *ody);

/* a new image of size nw x nh whose pixel (x, y) is the source window pixel src(x, y) */
static image *img_remap(const image *s, int depth, int nw, int nh, int thr,
                        void (*src)(int x, int y, const void *ctx, int *sx, int *sy), mapfn fm,
                        const void *ctx, int angle)
{
    image *d = img_new(depth, nw, nh);
    for (int y = 0; y < nh; y++)
        for (int x = 0; x < nw; x++) {
            int sx, sy;
            src(x, y, ctx, &sx, &sy);
            sv(d, x, y, gv(s, s->left + sx, s->top + sy), thr);
        }
    d->xres = s->xres; d->yres = s->yres;
    for (int i = 0; i < s->nfields; i++) {
        field f = s->fields[i];
        fm(f.x - s->left, f.y - s->top, f.dx, f.dy, ctx, &f.x, &f.y, &f.dx, &f.dy);
        f.angle = (f.angle + angle) % 360;
        add_field(d, &f);
    }
    return d;
}

typedef struct { int sw, sh, dw, dh; } scalectx;
static void scale_src(int x, int y, const void *c, int *sx, int *sy)
{
    const scalectx *k = c;
    *sx = k->dw ? (int)((long)x * k->sw / k->dw) : 0;
    *sy = k->dh ? (int)((long)y * k->sh / k->dh) : 0;
}
static void scale_fld(int x, int y, int dx, int dy, const void *c, int *ox, int *oy, int *odx, int *ody)
{
    const scalectx *k = c;
    *ox = k->sw ? (int)((long)x * k->dw / k->sw) : 0;
    *oy = k->sh ? (int)((long)y * k->dh / k->sh) : 0;
    *odx = k->sw ? (int)((long)dx * k->dw / k->sw) : 0;
    *ody = k->sh ? (int)((long)dy * k->dh / k->sh) : 0;
}
static image *img_scale(const image *s, int depth, int sw, int sh, int dw, int dh, int thr)
{
    scalectx k = { sw, sh, dw, dh };
    return img_remap(s, depth, dw, dh, thr, scale_src, scale_fld, &k, 0);
}

typedef struct { int w, h, deg; } rotctx;
static void rot_src(int x, int y, const void *c, int *sx, int *sy)
{
    const rotctx *k = c; /* (x, y) in the rotated image, clockwise rotation */
    if (k->deg == 90) { *sx = y; *sy = k->h - 1 - x; }
    else if (k->deg == 180) { *sx = k->w - 1 - x; *sy = k->h - 1 - y; }
    else if (k->deg == 270) { *sx = k->w - 1 - y; *sy = x; }
    else { *sx = x; *sy = y; }
}
static void rot_fld(int x, int y, int dx, int dy, const void *c, int *ox, int *oy, int *odx, int *ody)
{
    const rotctx *k = c;
    if (k->deg == 90) { *ox = k->h - y - dy; *oy = x; *odx = dy; *ody = dx; }
    else if (k->deg == 180) { *ox = k->w - x - dx; *oy = k->h - y - dy; *odx = dx; *ody = dy; }
    else if (k->deg == 270) { *ox = y; *oy = k->w - x - dx; *odx = dy; *ody = dx; }
    else { *ox = x; *oy = y; *odx = dx; *ody = dy; }
}
static image *img_rotate(const image *s, int deg)
{
    rotctx k = { s->w, s->h, deg };
    int swap = deg == 90 || deg == 270;
    return img_remap(s, s->depth, swap ? s->h : s->w, swap ? s->w : s->h, 128, rot_src, rot_fld, &k, deg);
}

/* ------------------------------------------------------------ library calls */
EXPORT int ampGetFileVersion(char **ver, int *a, int *b, int *c, int *d)
{
    setstr(ver, "zallefen stand-in 1.0.0.0");
    *a = 1; *b = 0; *c = 0; *d = 0;
    RET(OK);
}

EXPORT int ampGetMessageText(int st, char **msg)
{
    static const struct { int st; const char *text; } table[] = {
        { OK, "success" }, { E_NOIMAGE, "no image" }, { E_WRITE, "file could not be written" },
        { E_SMALL, "output buffer too small" }, { E_DEPTH, "wrong pixel depth for the operation" },
        { E_ARG, "invalid argument" }, { E_NOREAD, "nothing to read" }, { E_TYPE, "unknown file type" },
        { E_NOFILE, "file not found" }, { E_LICENCE, "not licensed" } };
    char buf[64];
    snprintf(buf, sizeof buf, "unknown status %d", st);
    for (size_t i = 0; i < sizeof table / sizeof table[0]; i++)
        if (table[i].st == st) snprintf(buf, sizeof buf, "%s", table[i].text);
    setstr(msg, buf);
    RET(OK);
}

EXPORT int ampCheckDLLThreadAttach(void) { RET(OK); }

EXPORT int ampTraceEnable(int enable, const char *file)
{
    g_trace = enable;
    snprintf(g_tracefile, sizeof g_tracefile, "%s", file ? file : "");
    return OK;
}

/* no licence is ever granted: the outputs are left alone */
EXPORT int ampGetLicenseInfo(int *expdate, int *bits) { (void)expdate; (void)bits; RET(E_LICENCE); }
EXPORT int ampSecurityEnableAppsFile(const char *f, int p, const char *u, unsigned *p1, unsigned *p2)
{ (void)f; (void)p; (void)u; (void)p1; (void)p2; RET(0); }
EXPORT int ampSecurityEnableAppsFileWc(const char *f, int p, const char *u, unsigned *p1, unsigned *p2)
{ (void)f; (void)p; (void)u; (void)p1; (void)p2; RET(0); }

/* ------------------------------------------------------------ image store */
static int create(image **pp, int depth, int w, int h)
{
    *pp = img_new(depth, w, h);
    return OK;
}
EXPORT int ampCreateWorkImage(image **pp, int w, int h) { RET(create(pp, 1, w, h)); }
EXPORT int ampCreateGrayWorkImage(image **pp, int w, int h) { RET(create(pp, 8, w, h)); }
EXPORT int ampCreateColorWorkImage(image **pp, int w, int h, int type) { (void)type; RET(create(pp, 32, w, h)); }
EXPORT int ampFreeImage(image *m) { if (!m) RET(E_NOIMAGE); img_free(m); RET(OK); }

EXPORT int ampCopyImage(image *s, image *d)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (s != d) img_take(d, img_dup(s));
    RET(OK);
}

EXPORT int ampGetImageMetrics(image *m, int *w, int *h, int *l, int *t, int *mw, int *mh)
{
    if (!m) RET(E_NOIMAGE);
    *w = m->w; *h = m->h; *l = m->left; *t = m->top; *mw = m->maxw; *mh = m->maxh;
    RET(OK);
}

EXPORT int ampGetGrayImageMetrics(image *m, int *w, int *h, int *l, int *t, int *mw, int *mh, int *depth)
{
    if (!m) RET(E_NOIMAGE);
    *w = m->w; *h = m->h; *l = m->left; *t = m->top; *mw = m->maxw; *mh = m->maxh; *depth = m->depth;
    RET(OK);
}

EXPORT int ampSetImageMetrics(image *m, int w, int h, int l, int t)
{
    if (!m) RET(E_NOIMAGE);
    if (w < 0 || h < 0 || l < 0 || t < 0) RET(E_ARG);
    if (l + w > m->maxw || t + h > m->maxh) {
        image *g = img_new(m->depth, l + w > m->maxw ? l + w : m->maxw, t + h > m->maxh ? t + h : m->maxh);
        for (int y = 0; y < m->maxh; y++)
            memcpy(g->pix + (size_t)y * pitch(g), m->pix + (size_t)y * pitch(m), pitch(m));
        g->xres = m->xres; g->yres = m->yres;
        g->fields = m->fields; g->nfields = m->nfields;
        m->fields = NULL;
        img_take(m, g);
    }
    m->w = w; m->h = h; m->left = l; m->top = t;
    RET(OK);
}

EXPORT int ampGetImageResolution(image *m, int *x, int *y)
{
    if (!m) RET(E_NOIMAGE);
    *x = m->xres; *y = m->yres;
    RET(OK);
}

EXPORT int ampSetImageResolution(image *m, int x, int y)
{
    if (!m) RET(E_NOIMAGE);
    if (x <= 0 || y <= 0) RET(E_ARG);
    m->xres = x; m->yres = y;
    RET(OK);
}

EXPORT int ampClearImage(image *m)
{
    if (!m) RET(E_NOIMAGE);
    memset(m->pix, m->depth == 1 ? 0 : 255, (size_t)pitch(m) * m->maxh);
    img_clear_fields(m);
    RET(OK);
}

EXPORT int ampGetImageAddress(image *m, unsigned char **addr)
{
    if (!m) RET(E_NOIMAGE);
    *addr = m->pix;
    RET(OK);
}

/* ------------------------------------------------------------ netpbm */
typedef struct { unsigned char *p; size_t n, cap; } dynbuf;
static void db_put(dynbuf *b, const void *s, size_t n)
{
    if (b->n + n > b->cap) {
        b->cap = (b->n + n) * 2 + 256;
        b->p = realloc(b->p, b->cap);
    }
    memcpy(b->p + b->n, s, n);
    b->n += n;
}
static void db_printf(dynbuf *b, const char *fmt, ...) __attribute__((format(printf, 2, 3)));
#include <stdarg.h>
static void db_printf(dynbuf *b, const char *fmt, ...)
{
    char tmp[512];
    va_list ap;
    va_start(ap, fmt);
    int n = vsnprintf(tmp, sizeof tmp, fmt, ap);
    va_end(ap);
    db_put(b, tmp, n < (int)sizeof tmp ? (size_t)n : sizeof tmp - 1);
}

typedef struct { const unsigned char *p; size_t n, pos; image *m; } reader;

static void parse_comment(reader *r)
{
    char line[256];
    size_t k = 0;
    r->pos++; /* '#' */
    while (r->pos < r->n && r->p[r->pos] != '\n') {
        if (k < sizeof line - 1) line[k++] = r->p[r->pos];
        r->pos++;
    }
    line[k] = 0;
    int a, b, c, d, e, used = 0;
    field f;
    memset(&f, 0, sizeof f);
    if (sscanf(line, " resolution %d %d", &a, &b) == 2) {
        r->m->xres = a; r->m->yres = b;
    } else if (sscanf(line, " field %15s %d %d %d %d %d %n", f.kind, &a, &b, &c, &d, &e, &used) == 6) {
        f.x = a; f.y = b; f.dx = c; f.dy = d; f.angle = e;
        snprintf(f.text, sizeof f.text, "%s", line + used);
        add_field(r->m, &f);
    }
}

static int next_int(reader *r, int *v)
{
    for (;;) {
        while (r->pos < r->n && isspace(r->p[r->pos])) r->pos++;
        if (r->pos < r->n && r->p[r->pos] == '#') { parse_comment(r); continue; }
        break;
    }
    if (r->pos >= r->n || !isdigit(r->p[r->pos])) return 0;
    long x = 0;
    while (r->pos < r->n && isdigit(r->p[r->pos])) x = x * 10 + (r->p[r->pos++] - '0');
    *v = (int)x;
    return 1;
}

/* one image from r into a new image; 0 ok, 1 nothing left, 47 malformed */
static int pnm_read_one(reader *r, image **out)
{
    while (r->pos < r->n && isspace(r->p[r->pos])) r->pos++;
    if (r->pos >= r->n) return 1;
    if (r->pos + 2 > r->n || r->p[r->pos] != 'P') return E_ARG;
    int kind = r->p[r->pos + 1] - '0';
    if (kind != 1 && kind != 2 && kind != 4 && kind != 5 && kind != 6) return E_ARG;
    r->pos += 2;
    image *m = img_new(1, 0, 0);
    r->m = m;
    int w, h, maxval = 1;
    if (!next_int(r, &w) || !next_int(r, &h) || w <= 0 || h <= 0 ||
        ((kind == 2 || kind == 5 || kind == 6) && (!next_int(r, &maxval) || maxval <= 0 || maxval > 255))) {
        img_free(m);
        return E_ARG;
    }
    img_alloc(m, kind == 1 || kind == 4 ? 1 : kind == 6 ? 32 : 8, w, h);
    if (kind >= 4) r->pos++; /* the single white space before the raster */
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            int v = 0;
            if (kind == 1 || kind == 2) {
                if (kind == 1) {
                    while (r->pos < r->n && (isspace(r->p[r->pos]) || r->p[r->pos] == '#')) {
                        if (r->p[r->pos] == '#') parse_comment(r); else r->pos++;
                    }
                    if (r->pos >= r->n) { img_free(m); return E_ARG; }
                    v = r->p[r->pos++] == '1';
                } else if (!next_int(r, &v)) { img_free(m); return E_ARG; }
                sv(m, x, y, kind == 1 ? (v ? 0 : 255) : v * 255 / maxval, 128);
            } else if (kind == 4) {
                size_t at = r->pos + (size_t)y * ((w + 7) / 8) + x / 8;
                if (at >= r->n) { img_free(m); return E_ARG; }
                sv(m, x, y, (r->p[at] & (0x80 >> (x & 7))) ? 0 : 255, 128);
            } else {
                int bpp = kind == 6 ? 3 : 1;
                size_t at = r->pos + ((size_t)y * w + x) * bpp;
                if (at + bpp > r->n) { img_free(m); return E_ARG; }
                if (kind == 5) sv(m, x, y, r->p[at] * 255 / maxval, 128);
                else {
                    unsigned char *px = m->pix + (size_t)y * pitch(m) + 4 * x;
                    px[0] = r->p[at + 2] * 255 / maxval; px[1] = r->p[at + 1] * 255 / maxval;
                    px[2] = r->p[at] * 255 / maxval; px[3] = 255;
                }
            }
        }
    if (kind == 4) r->pos += (size_t)h * ((w + 7) / 8);
    else if (kind == 5) r->pos += (size_t)w * h;
    else if (kind == 6) r->pos += (size_t)w * h * 3;
    *out = m;
    return OK;
}

/* the depth a file type asks for: 0 = the image's own, -1 = unknown type */
static int type_depth(const char *type, const char *filename)
{
    char t[16] = "";
    if (type && type[0]) snprintf(t, sizeof t, "%s", type);
    else if (filename) {
        const char *dot = strrchr(filename, '.');
        if (dot) snprintf(t, sizeof t, "%s", dot + 1);
    }
    for (char *c = t; *c; c++) *c = toupper((unsigned char)*c);
    if (!strcmp(t, "PBM") || !strcmp(t, "G4") || !strcmp(t, "G31") || !strcmp(t, "G32") || !strcmp(t, "TF2")) return 1;
    if (!strcmp(t, "PGM")) return 8;
    if (!strcmp(t, "PPM")) return 32;
    if (!strcmp(t, "PNM")) return 0;
    return -1;
}

static void pnm_write(const image *m, int depth, int reverse, int noascii, dynbuf *b)
{
    if (!depth) depth = m->depth;
    db_printf(b, "P%d\n", depth == 1 ? 4 : depth == 8 ? 5 : 6);
    if (!noascii) {
        db_printf(b, "# resolution %d %d\n", m->xres, m->yres);
        for (int i = 0; i < m->nfields; i++) {
            const field *f = &m->fields[i];
            if (f->x < m->left || f->y < m->top || f->x + f->dx > m->left + m->w || f->y + f->dy > m->top + m->h) continue;
            db_printf(b, "# field %s %d %d %d %d %d %s\n", f->kind, f->x - m->left, f->y - m->top, f->dx, f->dy, f->angle, f->text);
        }
    }
    db_printf(b, "%d %d\n", m->w, m->h);
    if (depth != 1) db_printf(b, "255\n");
    for (int y = 0; y < m->h; y++) {
        if (depth == 1) {
            for (int x = 0; x < m->w; x += 8) {
                unsigned char c = 0;
                for (int k = 0; k < 8 && x + k < m->w; k++)
                    if (black(m, m->left + x + k, m->top + y) != !!reverse) c |= 0x80 >> k;
                db_put(b, &c, 1);
            }
        } else {
            for (int x = 0; x < m->w; x++) {
                int g = gv(m, m->left + x, m->top + y);
                unsigned char px[3];
                if (m->depth == 32 && depth == 32) {
                    const unsigned char *s = m->pix + (size_t)(m->top + y) * pitch(m) + 4 * (m->left + x);
                    px[0] = s[2]; px[1] = s[1]; px[2] = s[0];
                } else px[0] = px[1] = px[2] = (unsigned char)g;
                if (reverse) for (int k = 0; k < 3; k++) px[k] = 255 - px[k];
                db_put(b, px, depth == 8 ? 1 : 3);
            }
        }
    }
}

static int load_file(const char *name, unsigned char **data, size_t *len)
{
    FILE *f = name ? fopen(name, "rb") : NULL;
    if (!f) return E_NOFILE;
    dynbuf b = { 0 };
    unsigned char tmp[65536];
    size_t n;
    while ((n = fread(tmp, 1, sizeof tmp, f)) > 0) db_put(&b, tmp, n);
    fclose(f);
    *data = b.p;
    *len = b.n;
    return OK;
}

/* index 0 and 1 both mean the first image */
static int load_from(image *m, const unsigned char *p, size_t n, int index)
{
    reader r = { p, n, 0, NULL };
    int want = index < 1 ? 1 : index, at = 0;
    for (;;) {
        image *one = NULL;
        int st = pnm_read_one(&r, &one);
        if (st == 1) return E_ARG;
        if (st) return st;
        if (++at == want) { img_take(m, one); return OK; }
        img_free(one);
    }
}

EXPORT int ampLoadImage(image *m, const char *file, const char *opt, const char *type, int index)
{
    (void)opt;
    if (!m) RET(E_NOIMAGE);
    if (type_depth(type, file) < 0) RET(E_TYPE);
    unsigned char *data;
    size_t len;
    int st = load_file(file, &data, &len);
    if (st) RET(st);
    st = load_from(m, data, len, index);
    free(data);
    RET(st);
}

EXPORT int ampLoadImageBuffer(image *m, const char *opt, const char *type, int index, const unsigned char *buf, int size)
{
    (void)opt;
    if (!m) RET(E_NOIMAGE);
    if (type && type[0] && type_depth(type, NULL) < 0) RET(E_TYPE);
    if (!buf || size <= 0) RET(E_ARG);
    RET(load_from(m, buf, (size_t)size, index));
}

EXPORT int ampCountImages(const char *file, const char *opt, const char *type, int *count)
{
    (void)opt;
    if (type_depth(type, file) < 0) RET(E_TYPE);
    unsigned char *data;
    size_t len;
    int st = load_file(file, &data, &len);
    if (st) RET(st);
    reader r = { data, len, 0, NULL };
    int n = 0;
    image *one;
    while ((st = pnm_read_one(&r, &one)) == OK) { img_free(one); n++; }
    free(data);
    *count = n;
    RET(st == 1 ? OK : st);
}

static int save(image *m, const char *file, const char *type, int reverse, int noascii)
{
    if (!m) return E_NOIMAGE;
    int depth = type_depth(type, file);
    if (depth < 0) return E_TYPE;
    dynbuf b = { 0 };
    pnm_write(m, depth, reverse, noascii, &b);
    FILE *f = file ? fopen(file, "wb") : NULL;
    int st = f && fwrite(b.p, 1, b.n, f) == b.n ? OK : E_WRITE;
    if (f) fclose(f);
    free(b.p);
    return st;
}

EXPORT int ampSaveImage(image *m, const char *file, const char *opt, const char *type, int reverse)
{ (void)opt; RET(save(m, file, type, reverse, 0)); }

EXPORT int ampSaveImageEx(image *m, const char *file, const char *opt, const char *type, int reverse, int noascii)
{ (void)opt; RET(save(m, file, type, reverse, noascii)); }

EXPORT int ampSaveImageBuffer(image *m, const char *opt, const char *type, int reverse, unsigned char *buf, int size, int *used)
{
    (void)opt;
    if (!m) RET(E_NOIMAGE);
    int depth = type && type[0] ? type_depth(type, NULL) : 0;
    if (depth < 0) RET(E_TYPE);
    if (!buf || size < 0) RET(E_ARG);
    dynbuf b = { 0 };
    pnm_write(m, depth, reverse, 0, &b);
    int n = b.n > (size_t)size ? size : (int)b.n;
    memcpy(buf, b.p, n);
    *used = n;
    int st = b.n > (size_t)size ? E_SMALL : OK;
    free(b.p);
    RET(st);
}

/* ------------------------------------------------------------ clipboard and packed DIBs */
EXPORT int ampSaveClipboard(image *m, void *hwnd)
{
    (void)hwnd;
    if (!m) RET(E_NOIMAGE);
    img_free(g_clipboard);
    g_clipboard = img_dup(m);
    RET(OK);
}

EXPORT int ampLoadClipboard(image *m, void *hwnd)
{
    (void)hwnd;
    if (!m || !g_clipboard) RET(E_NOIMAGE);
    img_take(m, img_dup(g_clipboard));
    RET(OK);
}

typedef struct {
    int32_t biSize, biWidth, biHeight;
    uint16_t biPlanes, biBitCount;
    uint32_t biCompression, biSizeImage;
    int32_t biXPelsPerMeter, biYPelsPerMeter;
    uint32_t biClrUsed, biClrImportant;
} bmih;

static int load_dib(image *m, const unsigned char *dib)
{
    if (!m) return E_NOIMAGE;
    if (!dib) return E_ARG;
    bmih hd;
    memcpy(&hd, dib, sizeof hd);
    int bits = hd.biBitCount, w = hd.biWidth, h = hd.biHeight < 0 ? -hd.biHeight : hd.biHeight;
    if ((bits != 1 && bits != 8 && bits != 24 && bits != 32) || w <= 0 || h <= 0 || hd.biCompression) return E_ARG;
    int ncolors = bits <= 8 ? (hd.biClrUsed ? (int)hd.biClrUsed : 1 << bits) : 0;
    const unsigned char *pal = dib + hd.biSize, *rows = pal + 4 * ncolors;
    int stride = (w * bits + 31) / 32 * 4;
    image *d = img_new(bits == 1 ? 1 : bits == 8 ? 8 : 32, w, h);
    for (int y = 0; y < h; y++) {
        const unsigned char *row = rows + (size_t)(hd.biHeight > 0 ? h - 1 - y : y) * stride;
        for (int x = 0; x < w; x++) {
            if (bits >= 24) {
                unsigned char *px = d->pix + (size_t)y * pitch(d) + 4 * x;
                memcpy(px, row + x * (bits / 8), 3);
                px[3] = 255;
                continue;
            }
            int idx = bits == 1 ? (row[x >> 3] >> (7 - (x & 7))) & 1 : row[x];
            const unsigned char *c = pal + 4 * (idx < ncolors ? idx : 0);
            sv(d, x, y, (c[0] + c[1] + c[2]) / 3, 128);
        }
    }
    if (hd.biXPelsPerMeter > 0) d->xres = (int)(hd.biXPelsPerMeter * 0.0254 + 0.5);
    if (hd.biYPelsPerMeter > 0) d->yres = (int)(hd.biYPelsPerMeter * 0.0254 + 0.5);
    img_take(m, d);
    return OK;
}

EXPORT int ampLoadDIBHandle(image *m, const unsigned char *dib, int style, int thr)
{ (void)style; (void)thr; RET(load_dib(m, dib)); }

EXPORT int ampLoadDIBSectionHandle(image *m, const unsigned char *dib, int style, int thr)
{ (void)style; (void)thr; RET(load_dib(m, dib)); }

EXPORT int ampCreateScaledDIB(image *m, unsigned char **out, ampRECT *rc)
{
    if (!m) RET(E_NOIMAGE);
    int w = rc->iRight - rc->iLeft, h = rc->iBottom - rc->iTop;
    if (w <= 0 || h <= 0) RET(E_ARG);
    image *s = img_scale(m, 1, m->w, m->h, w, h, 128);
    int stride = (w + 31) / 32 * 4;
    bmih hd = { 40, w, h, 1, 1, 0, (uint32_t)(stride * h), (int32_t)(s->xres / 0.0254), (int32_t)(s->yres / 0.0254), 2, 2 };
    unsigned char *dib = calloc(1, sizeof hd + 8 + (size_t)stride * h);
    memcpy(dib, &hd, sizeof hd);
    unsigned char pal[8] = { 255, 255, 255, 0, 0, 0, 0, 0 }; /* 0 white, 1 black */
    memcpy(dib + sizeof hd, pal, 8);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++)
            if (black(s, x, y)) dib[sizeof hd + 8 + (size_t)(h - 1 - y) * stride + x / 8] |= 0x80 >> (x & 7);
    img_free(s);
    *out = dib;
    RET(OK);
}

/* ------------------------------------------------------------ image operations */
static int thr_or_128(double t) { return t > 0 ? (int)t : 128; }

EXPORT int ampConvertImage(image *s, image *d, int flags, int thr)
{
    (void)flags;
    if (!s || !d) RET(E_NOIMAGE);
    img_take(d, img_convert(s, d->depth, thr_or_128(thr)));
    RET(OK);
}

EXPORT int ampThresholdImage(image *s, image *d, int style, double thr, double value, int opt)
{
    (void)style; (void)value; (void)opt;
    if (!s || !d) RET(E_NOIMAGE);
    img_take(d, img_convert(s, 1, thr_or_128(thr)));
    RET(OK);
}

static double window_mean(const image *m)
{
    double sum = 0;
    for (int y = 0; y < m->h; y++)
        for (int x = 0; x < m->w; x++) sum += gv(m, m->left + x, m->top + y);
    return m->w && m->h ? sum / ((double)m->w * m->h) : 255;
}

EXPORT int ampDynamicThreshold(image *s, image *d, double pcs, int blackthr, int hist, int lowpass)
{
    (void)hist; (void)lowpass;
    if (!s || !d) RET(E_NOIMAGE);
    if (s->depth == 1) RET(E_DEPTH);
    int t = (int)(window_mean(s) * (1 - pcs));
    if (blackthr > t) t = blackthr;
    img_take(d, img_convert(s, 1, t));
    RET(OK);
}

/* each window pixel of a grey image replaced by what op gives for it */
static int grey_each(image *m, int (*op)(const image *m, int x, int y, const void *ctx), const void *ctx)
{
    if (!m) return E_NOIMAGE;
    if (m->depth == 1) return E_DEPTH;
    image *d = img_dup(m);
    for (int y = m->top; y < m->top + m->h; y++)
        for (int x = m->left; x < m->left + m->w; x++) sv(d, x, y, op(m, x, y, ctx), 128);
    img_take(m, d);
    return OK;
}

static int op_level(const image *m, int x, int y, const void *c) { return gv(m, x, y) < *(const int *)c ? 0 : 255; }
static int op_edge(const image *m, int x, int y, const void *c)
{
    (void)c;
    int g = gv(m, x, y), r = x + 1 < m->left + m->w ? gv(m, x + 1, y) : g, b = y + 1 < m->top + m->h ? gv(m, x, y + 1) : g;
    return g < 128 || abs(g - r) > 64 || abs(g - b) > 64 ? 0 : 255;
}
static int op_local(const image *m, int x, int y, const void *c)
{
    int r = *(const int *)c, n = 0;
    long sum = 0;
    for (int j = y - r; j <= y + r; j++)
        for (int i = x - r; i <= x + r; i++)
            if (i >= m->left && j >= m->top && i < m->left + m->w && j < m->top + m->h) { sum += gv(m, i, j); n++; }
    return gv(m, x, y) < sum / n - 8 ? 0 : 255;
}

EXPORT int ampGrayAdaptiveThreshold(image *m, int style)
{
    int r = style == 0 ? 7 : 15;
    RET(grey_each(m, op_local, &r));
}

EXPORT int ampGreyImageProcess(image *m, int op)
{
    int level = op == 6 ? 64 : op == 7 ? 128 : op == 8 ? 192 : 0;
    if (level) RET(grey_each(m, op_level, &level));
    if (op == 19) RET(grey_each(m, op_edge, NULL));
    RET(m ? E_ARG : E_NOIMAGE);
}

EXPORT int ampGrayProcesses(image *m, int op)
{
    if (!m) RET(E_NOIMAGE);
    if (op != 1) RET(E_ARG); /* ampRemoveGrayscale */
    img_take(m, img_convert(m, 1, 128));
    RET(OK);
}

EXPORT int ampInvertImage(image *m)
{
    if (!m) RET(E_NOIMAGE);
    size_t n = (size_t)pitch(m) * m->maxh;
    for (size_t i = 0; i < n; i++)
        if (m->depth != 32 || i % 4 != 3) m->pix[i] = ~m->pix[i];
    RET(OK);
}

EXPORT int ampForceToChangePoint(image *m)
{
    if (!m) RET(E_NOIMAGE);
    if (m->depth != 1) RET(E_DEPTH);
    long n = 0;
    for (int y = m->top; y < m->top + m->h; y++)
        for (int x = m->left; x < m->left + m->w; x++) n += black(m, x, y);
    if (2 * n > (long)m->w * m->h)
        for (size_t i = 0; i < (size_t)pitch(m) * m->maxh; i++) m->pix[i] = ~m->pix[i];
    RET(OK);
}

EXPORT int ampGrayMirrorImage(image *m, int axis)
{
    if (!m) RET(E_NOIMAGE);
    if (axis != 'X' && axis != 'Y') RET(E_ARG);
    image *d = img_dup(m);
    for (int y = 0; y < m->h; y++)
        for (int x = 0; x < m->w; x++) {
            int sx = axis == 'Y' ? m->w - 1 - x : x, sy = axis == 'X' ? m->h - 1 - y : y;
            sv(d, m->left + x, m->top + y, gv(m, m->left + sx, m->top + sy), 128);
        }
    for (int i = 0; i < d->nfields; i++) {
        field *f = &d->fields[i];
        if (axis == 'X') f->y = 2 * m->top + m->h - f->y - f->dy;
        else f->x = 2 * m->left + m->w - f->x - f->dx;
    }
    img_take(m, d);
    RET(OK);
}

EXPORT int ampScaleImage(image *s, image *d, int thr, int sw, int dw, int sh, int dh)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (sw <= 0 || sh <= 0 || dw <= 0 || dh <= 0) RET(E_ARG);
    image *t = img_scale(s, d->depth, sw, sh, dw, dh, thr_or_128(thr));
    t->xres = (int)((long)s->xres * dw / sw);
    t->yres = (int)((long)s->yres * dh / sh);
    img_take(d, t);
    RET(OK);
}

EXPORT int ampScaleWidthResolution(image *s, image *d, int xres, int yres, double inches)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (xres <= 0 || yres <= 0 || inches <= 0 || !s->w || !s->h) RET(E_ARG);
    int dw = (int)(inches * xres + 0.5);
    int dh = (int)((double)s->h * dw / s->w * yres / xres + 0.5);
    image *t = img_scale(s, d->depth, s->w, s->h, dw, dh, 128);
    t->xres = xres; t->yres = yres;
    img_take(d, t);
    RET(OK);
}

EXPORT int ampGrayQuickScaleImage(image *s, image *d)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (!d->w || !d->h) RET(E_ARG);
    img_take(d, img_scale(s, 8, s->w, s->h, d->w, d->h, 128));
    RET(OK);
}

EXPORT int ampGrayInterpolate(image *s, image *d)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (s->depth != 8) RET(E_DEPTH);
    image *t = img_scale(s, 8, s->w, s->h, 2 * s->w, 2 * s->h, 128);
    for (int y = 0; y < t->h; y++) /* average in the neighbour the doubled pixel lies between */
        for (int x = 0; x < t->w; x++) {
            int sx = s->left + x / 2, sy = s->top + y / 2;
            int nx = x % 2 && x / 2 + 1 < s->w ? sx + 1 : sx, ny = y % 2 && y / 2 + 1 < s->h ? sy + 1 : sy;
            sv(t, x, y, (gv(s, sx, sy) + gv(s, nx, sy) + gv(s, sx, ny) + gv(s, nx, ny) + 2) / 4, 128);
        }
    t->xres = 2 * s->xres; t->yres = 2 * s->yres;
    img_take(d, t);
    RET(OK);
}

EXPORT int ampRotateImage(image *s, image *d, int deg)
{
    if (!s || !d) RET(E_NOIMAGE);
    if (deg != 90 && deg != 180 && deg != 270) RET(E_ARG);
    img_take(d, img_rotate(s, deg));
    RET(OK);
}

EXPORT int ampFilterImage(image *s, image *d, const char *style, const char *sub, int thr)
{
    if (!s || !d) RET(E_NOIMAGE);
    int code = sub ? atoi(sub) : 0;
    if (!style || strcasecmp(style, "major") || code < 200 || code > 202 || thr < 0 || thr > 9) RET(E_ARG);
    if (s->depth != 1) RET(E_DEPTH);
    image *t = img_dup(s);
    int r = code == 202 ? 2 : 1;
    for (int y = s->top; y < s->top + s->h; y++)
        for (int x = s->left; x < s->left + s->w; x++) {
            int n = 0, total = 0;
            for (int j = -r; j <= r; j++)
                for (int i = -r; i <= r; i++) {
                    if ((!i && !j) || (code == 200 && i && j)) continue;
                    total++;
                    n += black(s, x + i, y + j);
                }
            sv(t, x, y, (black(s, x, y) ? n > thr : 2 * n > total) ? 0 : 255, 128);
        }
    img_take(d, t);
    RET(OK);
}

/* ------------------------------------------------------------ printed fields */
static int inside(const image *m, const field *f)
{
    return f->x >= m->left && f->y >= m->top && f->x + f->dx <= m->left + m->w && f->y + f->dy <= m->top + m->h;
}

/* the characters of a field's text with their confidences; returns the count */
static int chars_of(const char *text, char *c, int *conf, int max)
{
    int n = 0;
    for (const char *p = text; *p && n < max; p++) {
        int smudged = *p == '~' && p[1];
        if (smudged) p++;
        c[n] = *p;
        conf[n++] = smudged ? 40 : 100;
    }
    return n;
}

static void plain_text(const char *text, char *out, size_t size, int *minconf)
{
    char c[128];
    int conf[128], n = chars_of(text, c, conf, 127);
    *minconf = 100;
    for (int i = 0; i < n; i++) if (conf[i] < *minconf) *minconf = conf[i];
    snprintf(out, size, "%.*s", n, c);
}

EXPORT int ampAnnotateImage(image *m, const char *text, const char *style, const char *opt, ampRECT *rc)
{
    (void)opt;
    if (!m) RET(E_NOIMAGE);
    int dx = rc->iRight - rc->iLeft, dy = rc->iBottom - rc->iTop;
    if (!text || !text[0] || dx <= 0 || dy <= 0 || rc->iLeft < 0 || rc->iTop < 0 ||
        rc->iRight > m->w || rc->iBottom > m->h) RET(E_ARG);
    field f;
    memset(&f, 0, sizeof f);
    snprintf(f.kind, sizeof f.kind, "%s", style ? style : "");
    snprintf(f.text, sizeof f.text, "%s", text);
    f.x = m->left + rc->iLeft; f.y = m->top + rc->iTop; f.dx = dx; f.dy = dy;
    add_field(m, &f);
    char c[128];
    int conf[128], n = chars_of(text, c, conf, 127);
    for (int i = 0; i < n; i++) {
        if (c[i] == ' ') continue;
        int x0 = f.x + dx * i / n, x1 = f.x + dx * (i + 1) / n, bar0 = x0 + (x1 - x0) / 3, bar1 = x1 - (x1 - x0) / 3;
        if (bar1 <= bar0) bar1 = bar0 + 1;
        for (int y = f.y; y < f.y + dy; y++)
            for (int x = bar0; x < bar1; x++) sv(m, x, y, 0, 128);
    }
    RET(OK);
}

/* ------------------------------------------------------------ code lines */
typedef struct { char text[MAXMICRLEN]; int conf[MAXMICRLEN], n; } codeline;
typedef struct { char aux[MAXMICRLEN], epc[MAXMICRLEN], route[MAXMICRLEN], onus[MAXMICRLEN], amount[MAXMICRLEN]; int conf[5]; } fields5;

static char symbol(char c, const char *table)
{
    if (table && strlen(table) >= 14)
        for (int k = 0; k < 4; k++) if (c == table[10 + k]) return 'A' + k;
    c = toupper((unsigned char)c);
    return c;
}

/* the five fields of a normalized line (symbols A-D), spaces dropped; conf may be NULL */
static void split_line(const char *line, const int *conf, fields5 *f)
{
    memset(f, 0, sizeof *f);
    for (int k = 0; k < 5; k++) f->conf[k] = 100;
    int n = (int)strlen(line), from[5] = { 0 }, to[5] = { 0 }, c1 = -1, c2 = -1;
    const char *a1 = strchr(line, 'A'), *a2 = a1 ? strchr(a1 + 1, 'A') : NULL;
    int ia1 = a1 ? (int)(a1 - line) : n;
    for (int i = 0; i < ia1; i++) if (line[i] == 'C') { if (c1 < 0) c1 = i; else if (c2 < 0) c2 = i; }
    if (c2 >= 0) { from[0] = c1 + 1; to[0] = c2; }
    if (a1 && ia1 > 0 && isdigit((unsigned char)line[ia1 - 1])) { from[1] = ia1 - 1; to[1] = ia1; }
    if (a2) {
        const char *b = strchr(a2, 'B');
        from[2] = ia1 + 1; to[2] = (int)(a2 - line);
        from[3] = to[2] + 1; to[3] = b ? (int)(b - line) : n;
    }
    const char *b1 = strchr(a2 ? a2 : line, 'B'), *b2 = b1 ? strchr(b1 + 1, 'B') : NULL;
    if (b2) { from[4] = (int)(b1 - line) + 1; to[4] = (int)(b2 - line); }
    char *outs[5] = { f->aux, f->epc, f->route, f->onus, f->amount };
    for (int k = 0; k < 5; k++) {
        int o = 0;
        for (int i = from[k]; i < to[k]; i++) {
            if (line[i] == ' ') continue;
            outs[k][o++] = line[i];
            if (conf && conf[i] < f->conf[k]) f->conf[k] = conf[i];
        }
        outs[k][o] = 0;
    }
}

static void fields_to(ampMICRINFO *mi, const fields5 *f)
{
    snprintf((char *)mi->check, MAXMICRLEN, "%s", f->aux);
    snprintf((char *)mi->epc, MAXMICRLEN, "%s", f->epc);
    snprintf((char *)mi->route, MAXMICRLEN, "%s", f->route);
    snprintf((char *)mi->account, MAXMICRLEN, "%s", f->onus);
    snprintf((char *)mi->amount, MAXMICRLEN, "%s", f->amount);
}

static int is_kind(const field *f, const char *kind) { return !strcmp(f->kind, kind); }

/* the lowest visible field of one of the kinds (NULL-terminated); Do180 allows ANGLE 180 */
static const field *lowest(const image *m, const char **kinds, int do180)
{
    const field *best = NULL;
    for (int pass = 0; pass < (do180 ? 2 : 1) && !best; pass++)
        for (int i = 0; i < m->nfields; i++) {
            const field *f = &m->fields[i];
            int ok = 0;
            for (const char **k = kinds; *k; k++) ok |= is_kind(f, *k);
            if (!ok || !inside(m, f) || f->angle != (pass ? 180 : 0)) continue;
            if (!best || f->y + f->dy > best->y + best->dy) best = f;
        }
    return best;
}

static const field *code_field(const image *m, const ampMICRINFO *mi)
{
    static const char *e13b[] = { "E13B", NULL }, *cmc7[] = { "CMC7", NULL };
    return lowest(m, mi->Code == 2 ? cmc7 : e13b, mi->Do180 > 0);
}

/* reads the code line into mi; 67 when there is none */
static int read_code(const image *m, ampMICRINFO *mi, const field **found, codeline *raw)
{
    const field *f = code_field(m, mi);
    if (found) *found = f;
    if (!f) return E_NOREAD;
    char c[128];
    int conf[128], n = chars_of(f->text, c, conf, 127), out = 0;
    codeline line = { { 0 }, { 0 }, 0 };
    for (int i = 0; i < n && out < 80; i++) {
        char ch = symbol(c[i], NULL);
        if (ch == ' ' && mi->NoBlanks) continue;
        int valid = isdigit((unsigned char)ch) || ch == ' ' || (ch >= 'A' && ch <= 'D');
        int cf = valid ? conf[i] : 0;
        char res = cf < mi->MinCon ? '*' : ch;
        line.text[out] = ch; line.conf[out] = cf;
        if (mi->UseTranslator) {
            int idx = isdigit((unsigned char)res) ? res - '0' : res == ' ' ? 14 : res == '*' ? 15 : res - 'A' + 10;
            res = (char)mi->translator[idx];
        }
        mi->resultchar[out] = (unsigned char)res;
        mi->bestchar[out] = (unsigned char)ch;
        mi->percent[out] = cf;
        mi->char_x[out] = f->x - m->left + f->dx * i / (n ? n : 1);
        out++;
    }
    line.n = out;
    mi->resultchar[out] = 0;
    mi->lastchar = out;
    char parsed[MAXMICRLEN];
    for (int i = 0; i < out; i++) parsed[i] = line.conf[i] < mi->MinCon ? '*' : line.text[i];
    parsed[out] = 0;
    fields5 fl;
    split_line(parsed, NULL, &fl);
    fields_to(mi, &fl);
    mi->percent[86] = f->x - m->left; mi->percent[87] = f->dx;
    mi->percent[88] = f->y - m->top; mi->percent[89] = f->dy;
    mi->Skew = 0;
    mi->DoneRepair = 0;
    mi->Done180 = f->angle == 180;
    if (raw) *raw = line;
    return OK;
}

EXPORT int ampReadMicr(image *m, ampMICRINFO *mi)
{
    if (!m) RET(E_NOIMAGE);
    RET(read_code(m, mi, NULL, NULL));
}

EXPORT int ampReadMicrPage(image *m, ampMICRINFO *mi, int *l, int *t, int *w, int *h)
{
    if (!m) RET(E_NOIMAGE);
    const field *f;
    int st = read_code(m, mi, &f, NULL);
    if (!st) { *l = f->x - m->left; *t = f->y - m->top; *w = f->dx; *h = f->dy; }
    RET(st);
}

EXPORT int ampParseMicr(ampMICRINFO *src, ampMICRINFO *dst)
{
    if (src->lastchar <= 0) RET(E_ARG);
    char line[MAXMICRLEN];
    int n = src->lastchar < MAXMICRLEN ? src->lastchar : MAXMICRLEN - 1;
    for (int i = 0; i < n; i++) line[i] = symbol((char)src->resultchar[i], NULL);
    line[n] = 0;
    fields5 f;
    split_line(line, NULL, &f);
    fields_to(dst, &f);
    RET(OK);
}

EXPORT int ampFormatMICRFields(const char *src, int filter, const char *table, char **out, char **aux,
                               char **epc, char **route, char **onus, char **amount)
{
    if (!src || !src[0]) RET(E_ARG);
    char line[MAXMICRLEN], shown[MAXMICRLEN];
    int n = 0, k = 0;
    for (const char *p = src; *p && n < MAXMICRLEN - 1; p++) line[n++] = symbol(*p, table);
    line[n] = 0;
    for (int i = 0; i < n; i++) if (!(filter && line[i] == ' ')) shown[k++] = line[i];
    shown[k] = 0;
    fields5 f;
    split_line(line, NULL, &f);
    setstr(out, shown); setstr(aux, f.aux); setstr(epc, f.epc); setstr(route, f.route);
    setstr(onus, f.onus); setstr(amount, f.amount);
    RET(OK);
}

EXPORT int ampAssembleMICR(const char *aux, const char *epc, const char *route, const char *onus,
                           const char *amount, const char *table, char **out)
{
    char sym[4] = { 'A', 'B', 'C', 'D' }, line[4 * MAXMICRLEN];
    if (table && strlen(table) >= 14) memcpy(sym, table + 10, 4);
    int n = 0;
    if (aux && aux[0]) n += snprintf(line + n, sizeof line - n, "%c%s%c", sym[2], aux, sym[2]);
    n += snprintf(line + n, sizeof line - n, "%s%c%s%c%s", epc ? epc : "", sym[0], route ? route : "", sym[0], onus ? onus : "");
    if (amount && amount[0]) snprintf(line + n, sizeof line - n, "%c%s%c", sym[1], amount, sym[1]);
    setstr(out, line);
    RET(OK);
}

static int family_ok(const field *f, int code)
{
    int e13b = is_kind(f, "E13B"), cmc7 = is_kind(f, "CMC7"), ocra = is_kind(f, "OCRA"), ocrb = is_kind(f, "OCRB");
    if (code == 0x100) return e13b || cmc7 || ocra || ocrb;
    if (code == 1) return e13b;
    if (code == 2 || code == 3) return cmc7;
    if (code >= 0x4 && code <= 0x14) return ocra;
    if (code >= 0x20 && code <= 0xA0) return ocrb;
    return 0;
}

EXPORT int ampReadOCR(image *m, ampOCRINFO *oi)
{
    if (!m) RET(E_NOIMAGE);
    int region[4] = { 0, 0, m->w, m->h };
    if (oi->Roi) {
        region[0] = oi->RoiX + oi->RoiLeftOffset;
        region[2] = oi->RoiDX < 0 ? m->w : region[0] + oi->RoiDX;
        region[3] = m->h - oi->RoiY - oi->RoiTopOffset;
        region[1] = oi->RoiDY < 0 ? 0 : region[3] - oi->RoiDY;
    }
    const field *best = NULL;
    for (int i = 0; i < m->nfields; i++) {
        const field *f = &m->fields[i];
        int x = f->x - m->left, y = f->y - m->top;
        if (!family_ok(f, oi->Code) || !inside(m, f) || f->angle || x < region[0] || y < region[1] ||
            x + f->dx > region[2] || y + f->dy > region[3]) continue;
        if (!best || f->y + f->dy > best->y + best->dy) best = f;
    }
    oi->lastchar = 0;
    if (best) {
        char c[128];
        int conf[128], n = chars_of(best->text, c, conf, 127);
        if (n > MAXMICRLEN - 1) n = MAXMICRLEN - 1;
        for (int i = 0; i < n; i++) {
            oi->resultchar[i] = conf[i] < oi->MinCon ? '*' : c[i];
            oi->char_x[i] = best->x - m->left + best->dx * i / n;
            oi->char_dx[i] = best->dx / n;
            oi->char_y[i] = best->y - m->top;
            oi->char_dy[i] = best->dy;
        }
        oi->resultchar[n] = 0;
        oi->lastchar = n;
    }
    RET(OK);
}

/* ------------------------------------------------------------ remittance */
static int read_remit(image *m, ampMICRINFO *mi, ampCARINFO *car, int *l, int *t, int *w, int *h)
{
    if (!m) return E_NOIMAGE;
    const field *code;
    int st = read_code(m, mi, &code, NULL), found = 0;
    if (!st) {
        car->nMicrXRoi = code->x - m->left; car->nMicrYRoi = code->y - m->top;
        car->nMicrDXRoi = code->dx; car->nMicrDYRoi = code->dy;
    }
    static const char *kinds[3] = { "AMOUNT", "DATE", "CHECKNO" };
    int x0 = 0, y0 = 0, x1 = 0, y1 = 0;
    for (int k = 0; k < 3; k++) {
        const char *one[] = { kinds[k], NULL };
        const field *f = lowest(m, one, 0);
        if (!f) continue;
        int x = f->x - m->left, y = f->y - m->top;
        car->f[k][0] = x; car->f[k][1] = y; car->f[k][2] = f->dx; car->f[k][3] = f->dy;
        plain_text(f->text, (char *)car->text[2 * k], MAXMICRLEN, &car->f[k][4]);
        car->text[2 * k + 1][0] = 0;
        if (!found++) { x0 = x; y0 = y; x1 = x + f->dx; y1 = y + f->dy; }
        if (x < x0) x0 = x;
        if (y < y0) y0 = y;
        if (x + f->dx > x1) x1 = x + f->dx;
        if (y + f->dy > y1) y1 = y + f->dy;
    }
    *l = x0; *t = y0; *w = x1 - x0; *h = y1 - y0;
    return st && !found ? E_NOREAD : OK;
}

EXPORT int ampReadMicrRemit(image *m, ampMICRINFO *mi, ampCARINFO *car, int *l, int *t, int *w, int *h)
{ RET(read_remit(m, mi, car, l, t, w, h)); }

EXPORT int ampReadMicrRemitEx(image *m, ampMICRINFO *mi, ampCARINFO *car, int retry, int *l, int *t, int *w, int *h)
{ (void)retry; RET(read_remit(m, mi, car, l, t, w, h)); }

/* ------------------------------------------------------------ camera and scanner */
static void copy_out(image *src, image *out)
{
    if (src && out) img_take(out, img_convert(src, out->depth, 128));
}

static int camera(image *front, image *back, char **results, image *fo, image *bo, ampCameraRes *r,
                  ampMICRINFO *mi, image *gfo, image *gbo, int *angle)
{
    r->REARMISSING = back == NULL;
    r->FRONTMISSING = front == NULL;
    setstr(results, "");
    if (!front) return OK;
    long n = 0;
    for (int y = front->top; y < front->top + front->h; y++)
        for (int x = front->left; x < front->left + front->w; x++) n += black(front, x, y);
    double share = front->w && front->h ? (double)n / ((double)front->w * front->h) : 0;
    r->IMG2DARK = share > 0.5;
    r->IMG2LIGHT = share < 0.01;
    r->IMGNOTSIZE = front->w <= front->h;
    r->IMAGESOK = !r->IMG2DARK && !r->IMG2LIGHT && !r->IMGNOTSIZE;
    const field *f;
    codeline line;
    if (!read_code(front, mi, &f, &line)) {
        fields5 fl;
        split_line(line.text, line.conf, &fl);
        r->MICROK = 1;
        r->MICRCONF = 100;
        for (int i = 0; i < line.n; i++) if (line.text[i] != ' ' && line.conf[i] < r->MICRCONF) r->MICRCONF = line.conf[i];
        snprintf((char *)r->AUXONUS, MAXMICRLEN, "%s", fl.aux);
        snprintf((char *)r->ROUTE, MAXMICRLEN, "%s", fl.route);
        snprintf((char *)r->ONUS, MAXMICRLEN, "%s", fl.onus);
        setstr(results, (char *)mi->resultchar);
        *angle = f->angle;
    }
    copy_out(front, fo); copy_out(back, bo); copy_out(front, gfo); copy_out(back, gbo);
    return OK;
}

EXPORT int ampReadCameraEx(image *front, image *back, const char *opt, char **results, image *fo, image *bo,
                           ampCameraRes2 *r, ampMICRINFO *mi, image *gfo, image *gbo)
{
    (void)opt;
    int angle = 0, st = camera(front, back, results, fo, bo, &r->r, mi, gfo, gbo, &angle);
    r->ORIENTATION = angle;
    r->ORIGINX = r->ORIGINY = 0;
    if (front) {
        r->CHECKWIDTH = front->w; r->CHECKHEIGHT = front->h;
        r->nResX = front->xres; r->nResY = front->yres;
    }
    RET(st);
}

EXPORT int ampReadScannerForChecks(image *front, image *back, const char *opt, char **results, image *fo,
                                   image *bo, ampCameraRes *r, ampMICRINFO *mi)
{
    (void)opt;
    int angle;
    RET(camera(front, back, results, fo, bo, r, mi, NULL, NULL, &angle));
}

/* ------------------------------------------------------------ auto-redact */
EXPORT int ampReadMicrAutoRedact(image *m, ampMICRINFO *mi, ampREDACTINFO *ri, int style, int *count)
{
    if (!m) RET(E_NOIMAGE);
    const field *code;
    int st = read_code(m, mi, &code, NULL);
    *count = 0;
    if (st) RET(st);
    memset(ri, 0, sizeof *ri);
    ri->nEngineVersion = 1;
    ri->nInputStyle = ri->nCheckStyle = style;
    ri->nEstDPI = m->xres;
    ri->micr[0] = code->x - m->left; ri->micr[1] = code->y - m->top; ri->micr[2] = code->dx; ri->micr[3] = code->dy;
    static const char *kinds[3] = { "PAYER", "PAYEE", "SIGNATURE" };
    int seen[3] = { 0, 0, 0 };
    for (int i = 0; i < m->nfields;) {
        field *f = &m->fields[i];
        int k = 0;
        while (k < 3 && !is_kind(f, kinds[k])) k++;
        if (k == 3 || !inside(m, f)) { i++; continue; }
        if (!seen[k]++) {
            int *r = ri->region[k];
            r[0] = f->x - m->left; r[1] = f->y - m->top; r[2] = f->dx; r[3] = f->dy;
            char plain[128];
            plain_text(f->text, plain, sizeof plain, &r[4]);
        }
        for (int y = f->y; y < f->y + f->dy; y++)
            for (int x = f->x; x < f->x + f->dx; x++) sv(m, x, y, 255, 128);
        m->fields[i] = m->fields[--m->nfields];
        (*count)++;
    }
    ri->nPayerRegionCount = seen[0];
    ri->nPayeeRegionCount = seen[1];
    RET(OK);
}

/* ------------------------------------------------------------ verify */
static int vote(image *m, image *out, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri, int repair)
{
    if (!m) return E_NOIMAGE;
    codeline line;
    int st = read_code(m, mi, NULL, &line);
    if (st) return st;
    char h[MAXMICRLEN];
    int nh = 0;
    for (int i = 0; i < hw->lastchar && i < MAXMICRLEN && hw->resultchar[i]; i++)
        if (hw->resultchar[i] != ' ') h[nh++] = symbol((char)hw->resultchar[i], NULL);
    int n = 0;
    for (int i = 0; i < mi->lastchar; i++) {
        if (line.text[i] == ' ') continue;
        char got = (char)mi->resultchar[i], real = line.text[i];
        int agree;
        if (got == '*') {
            agree = n < nh ? (repair ? 2 : 0) : 3;
            if (agree == 2) { got = h[n]; mi->DoneRepair = 1; }
        } else agree = n < nh && h[n] == real ? 1 : 3;
        ri->resultchar[n] = (unsigned char)got;
        ri->bestchar[n] = (unsigned char)real;
        ri->percent[n] = agree;
        ri->char_x[n] = mi->char_x[i];
        n++;
    }
    ri->resultchar[n] = 0;
    ri->lastchar = n;
    fields5 f;
    split_line((char *)ri->resultchar, NULL, &f);
    fields_to(ri, &f);
    if (out) img_take(out, img_dup(m));
    return OK;
}

EXPORT int ampVoteMICRRepair(image *m, image *o, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri) { RET(vote(m, o, mi, hw, ri, 1)); }
EXPORT int ampVoteMICRRetry(image *m, image *o, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri) { RET(vote(m, o, mi, hw, ri, 0)); }
EXPORT int ampVoteIrdRepair(image *m, image *o, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri) { RET(vote(m, o, mi, hw, ri, 1)); }
EXPORT int ampVoteIrdRetry(image *m, image *o, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri) { RET(vote(m, o, mi, hw, ri, 0)); }

/* digits without leading zeros */
static void numeric(const char *s, char *out)
{
    int n = 0;
    for (; *s; s++)
        if (isdigit((unsigned char)*s) && (n || *s != '0')) out[n++] = *s;
    out[n] = 0;
}

static int field_verify(image *m, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri,
                        ampFIELDCONFIDENCE *out, int *level, int *minconf)
{
    if (!m) return E_NOIMAGE;
    codeline line;
    int st = read_code(m, mi, NULL, &line);
    if (st) return st;
    line.text[line.n] = 0;
    fields5 f;
    split_line(line.text, line.conf, &f);
    fields_to(ri, &f);
    const unsigned char *hwf[4] = { hw->check, hw->route, hw->account, hw->amount };
    const char *rdf[4] = { f.aux, f.route, f.onus, f.amount };
    const int confk[4] = { f.conf[0], f.conf[2], f.conf[3], f.conf[4] };
    int res[4];
    *minconf = 100;
    for (int k = 0; k < 4; k++) {
        char a[MAXMICRLEN], b[MAXMICRLEN];
        numeric((const char *)hwf[k], a);
        numeric(rdf[k], b);
        res[k] = !hwf[k][0] ? 100 : !strcmp(a, b) && rdf[k][0] ? confk[k] : 0;
        if (res[k] < *minconf) *minconf = res[k];
    }
    out->check = res[0]; out->route = res[1]; out->account = res[2]; out->amount = res[3];
    *level = 1;
    return OK;
}

EXPORT int ampFieldVerify(image *m, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri, ampFIELDCONFIDENCE *in,
                          ampFIELDCONFIDENCE *out, int *level, int *minconf)
{ (void)in; RET(field_verify(m, mi, hw, ri, out, level, minconf)); }

EXPORT int ampFieldVerifyIrd(image *m, ampMICRINFO *mi, ampMICRINFO *hw, ampMICRINFO *ri, ampFIELDCONFIDENCE *in,
                             ampFIELDCONFIDENCE *out, int *level, int *minconf)
{ (void)in; RET(field_verify(m, mi, hw, ri, out, level, minconf)); }

/* ------------------------------------------------------------ barcodes and coupons */
static const char *g_symbologies[] = { "3of9", "Codabar", "I2of5", "A2of5", "128", "93", "2of5", "UPC_A",
    "UPC_E", "EAN_13", "EAN_8", "Postnet", "PDF417", "Patch", "UUC128", "BCC32", "39_NOSS", "Planet",
    "DMatrix", "FSB", "MAT25", "FSB_AUSN", "FSB_AUSC", "39_EXT23", "FSB_DK", "QR", "AZTEC", "4STATEUSPS" };

static int symbology_bit(const field *f)
{
    for (int i = 0; i < (int)(sizeof g_symbologies / sizeof g_symbologies[0]); i++)
        if (is_kind(f, g_symbologies[i])) return 1 << i;
    return 0;
}

EXPORT int ampReadBar(image *m, ampBarArgs *args, ampBarOut *out, char *ascii, ampBarPageInfo *page)
{
    if (!m) RET(E_NOIMAGE);
    if (!out || !ascii || !args->SymbologyMask) RET(E_ARG);
    memset(page, 0, sizeof *page);
    int used = 0, n = 0;
    for (int i = 0; i < m->nfields && n < args->MaxBars; i++) {
        const field *f = &m->fields[i];
        int bit = symbology_bit(f);
        if (!bit || !inside(m, f)) continue;
        page->TestedBarComponents++;
        char text[128];
        int conf;
        plain_text(f->text, text, sizeof text, &conf);
        int len = (int)strlen(text);
        if (!(args->SymbologyMask & (uint32_t)bit) || len < args->Length || used + len + 1 > args->MaxAscii + 1) continue;
        ampBarOut *o = &out[n++];
        memcpy(ascii + used, text, len + 1);
        o->pText = ascii; o->TextOffset = used; o->TextLen = len;
        used += len + 1;
        o->Symbology = bit; o->X = f->x - m->left; o->Y = f->y - m->top; o->dx = f->dx; o->dy = f->dy;
        o->Angle = f->angle; o->ConfValue = conf; o->iPartial = conf < 100;
        if (o->iPartial) page->PartialsRead++; else page->BarsRead++;
    }
    RET(OK);
}

EXPORT int ampGetBarCodeData(ampBarOut *out, ampBarPageInfo *page, int index, int partial, char **text, ampBarCodeInfo *info)
{
    if (!out || index < 1) RET(E_ARG);
    int total = page->BarsRead + page->PartialsRead, seen = 0;
    for (int i = 0; i < total; i++) {
        const ampBarOut *o = &out[i];
        if (!o->iPartial != !partial || ++seen != index) continue;
        char buf[256];
        snprintf(buf, sizeof buf, "%.*s", o->TextLen, o->pText + o->TextOffset);
        setstr(text, buf);
        memset(info, 0, sizeof *info);
        info->TextLen = o->TextLen; info->Symbology = o->Symbology;
        info->rotated = o->Angle == 90 || o->Angle == 270;
        info->ConfValue = o->ConfValue;
        info->dx = o->dx; info->dy = o->dy; info->X = o->X; info->Y = o->Y;
        RET(OK);
    }
    RET(E_ARG);
}

typedef struct { int type, mask, checksum, minlen, maxlen; } couponfield;

static const field *coupon_find(const image *m, const couponfield *c)
{
    for (int i = 0; m && i < m->nfields; i++) {
        const field *f = &m->fields[i];
        if (!inside(m, f) || (f->angle != 0 && f->angle != 180)) continue;
        char text[128];
        int conf;
        plain_text(f->text, text, sizeof text, &conf);
        int len = (int)strlen(text);
        if (c->type == 1 && (symbology_bit(f) & c->mask) && len >= c->minlen && (!c->maxlen || len <= c->maxlen)) return f;
        if (c->type == 2 && (is_kind(f, "E13B") || is_kind(f, "CMC7"))) return f;
        if (c->type == 3 && (is_kind(f, "OCRA") || is_kind(f, "OCRB"))) return f;
    }
    return NULL;
}

EXPORT int ampDetectCoupon(image *front, image *back, int forceres, int nfields, int *detected, int *rot180, int *side,
                           int type1, int mask1, int chk1, int min1, int max1, int type2, int mask2, int chk2, int min2, int max2,
                           int *len1, int *len2, unsigned char *res1, unsigned char *res2,
                           int *dx1, int *dy1, int *x1, int *y1, int *dx2, int *dy2, int *x2, int *y2)
{
    (void)forceres;
    if (!front) RET(E_NOIMAGE);
    if (nfields < 1 || nfields > 2) RET(E_ARG);
    couponfield want[2] = { { type1, mask1, chk1, min1, max1 }, { type2, mask2, chk2, min2, max2 } };
    int *lens[2] = { len1, len2 }, *dxs[2] = { dx1, dx2 }, *dys[2] = { dy1, dy2 }, *xs[2] = { x1, x2 }, *ys[2] = { y1, y2 };
    unsigned char *res[2] = { res1, res2 };
    *detected = *rot180 = *side = 0;
    for (int s = 0; s < 2; s++) {
        image *m = s ? back : front;
        const field *found[2] = { NULL, NULL };
        int all = m != NULL;
        for (int k = 0; k < nfields; k++) all &= (found[k] = coupon_find(m, &want[k])) != NULL;
        if (!all) continue;
        *detected = 1;
        *side = s;
        for (int k = 0; k < nfields; k++) {
            const field *f = found[k];
            char text[128];
            int conf;
            plain_text(f->text, text, sizeof text, &conf);
            *lens[k] = (int)strlen(text);
            if (res[k]) memcpy(res[k], text, strlen(text) + 1);
            *dxs[k] = want[k].type == 1 ? symbology_bit(f) : 0;
            *dys[k] = 0;
            *xs[k] = f->x - m->left; *ys[k] = f->y - m->top;
            if (f->angle == 180) *rot180 = 1;
        }
        break;
    }
    RET(OK);
}

/* ------------------------------------------------------------ preparation and statistics */
static int row_black(const image *m, int y) { for (int x = 0; x < m->w; x++) if (!black(m, x, y)) return 0; return 1; }
static int col_black(const image *m, int x) { for (int y = 0; y < m->h; y++) if (!black(m, x, y)) return 0; return 1; }

EXPORT int ampPrepMicr(image *s, image *d, ampPrepInfo *pi)
{
    if (!s || !d) RET(E_NOIMAGE);
    int deg = pi->Rotate;
    if (deg != 0 && deg != 90 && deg != 180 && deg != 270) RET(E_ARG);
    image *t = img_rotate(s, deg);
    if (pi->BlackEdges) {
        int top = 0, bottom = t->h, left = 0, right = t->w;
        while (top < t->h && row_black(t, top)) top++;
        while (bottom > top && row_black(t, bottom - 1)) bottom--;
        while (left < t->w && col_black(t, left)) left++;
        while (right > left && col_black(t, right - 1)) right--;
        for (int y = 0; y < t->h; y++)
            for (int x = 0; x < t->w; x++)
                if (y < top || y >= bottom || x < left || x >= right) sv(t, x, y, 255, 128);
    }
    pi->SkewDetected = 0;
    img_take(d, t);
    RET(OK);
}

EXPORT int ampSobelEdgePrepEx(image *s, image *d, ampPrepInfo *pi, int type, ampQUAD *q, int mindx, int mindy,
                              int minglyphs, int typeglyph, int *found, int *gx, int *gy, int *gdx, int *gdy,
                              int *sl, int *sr, int *st, int *sb)
{
    (void)pi; (void)type; (void)minglyphs; (void)typeglyph;
    if (!s || !d) RET(E_NOIMAGE);
    if (s->depth < 8) RET(E_DEPTH);
    img_take(d, img_dup(s));
    q->ulcX = 0; q->ulcY = 0; q->urcX = s->w; q->urcY = 0;
    q->llcX = 0; q->llcY = s->h; q->lrcX = s->w; q->lrcY = s->h;
    *found = 0;
    for (int i = 0; i < s->nfields; i++) {
        const field *f = &s->fields[i];
        if (!inside(s, f) || f->dx < mindx || f->dy < mindy) continue;
        if (!(*found)++) { *gx = f->x - s->left; *gy = f->y - s->top; *gdx = f->dx; *gdy = f->dy; }
    }
    *sl = *sr = *st = *sb = 0;
    RET(OK);
}

EXPORT int ampGetRunsInfo(image *m, ampRUNSINFO *ri)
{
    if (!m) RET(E_NOIMAGE);
    if (m->depth != 1) RET(E_DEPTH);
    int runs = 0, pixels = 0;
    for (int y = m->top; y < m->top + m->h; y++)
        for (int x = m->left; x < m->left + m->w;) {
            if (!black(m, x, y)) { x++; continue; }
            int len = 0;
            while (x < m->left + m->w && black(m, x, y)) { x++; len++; }
            if (len >= ri->nMinWidth && len <= ri->nMaxWidth) { runs++; pixels += len; }
        }
    ri->nTotalBlackRuns = runs;
    ri->nTotalBlackPixels = pixels;
    RET(OK);
}

EXPORT int ampCheckImageQuality(image *m, ampQUALITYINFO *q)
{
    if (!m) RET(E_NOIMAGE);
    int w = m->w, h = m->h;
    unsigned char *seen = calloc((size_t)w * h + 1, 1);
    int *stack = malloc(sizeof(int) * ((size_t)w * h + 1));
    long blacks = 0, runs = 0, runpixels = 0;
    uint32_t peak = 0, speckles = 0, streaks = 0;
    for (int y = 0; y < h; y++) {
        int rowblack = 0;
        for (int x = 0; x < w;) {
            if (!black(m, m->left + x, m->top + y)) { x++; continue; }
            uint32_t len = 0;
            while (x < w && black(m, m->left + x, m->top + y)) { x++; len++; }
            runs++; runpixels += len; rowblack += len;
            if (len > peak) peak = len;
        }
        blacks += rowblack;
        if (w && rowblack * 1000L >= (long)q->nStreakDensity * w) streaks++;
    }
    for (int y = 0; y < h; y++) /* 8-connected black specks no bigger than the pixel size */
        for (int x = 0; x < w; x++) {
            if (seen[y * w + x] || !black(m, m->left + x, m->top + y)) continue;
            int top = 0, x0 = x, x1 = x, y0 = y, y1 = y;
            stack[top++] = y * w + x;
            seen[y * w + x] = 1;
            while (top) {
                int p = stack[--top], px = p % w, py = p / w;
                if (px < x0) x0 = px;
                if (px > x1) x1 = px;
                if (py < y0) y0 = py;
                if (py > y1) y1 = py;
                for (int j = -1; j <= 1; j++)
                    for (int i = -1; i <= 1; i++) {
                        int nx = px + i, ny = py + j;
                        if (nx < 0 || ny < 0 || nx >= w || ny >= h || seen[ny * w + nx] || !black(m, m->left + nx, m->top + ny)) continue;
                        seen[ny * w + nx] = 1;
                        stack[top++] = ny * w + nx;
                    }
            }
            if (x1 - x0 + 1 <= q->nXPixelSize && y1 - y0 + 1 <= q->nYPixelSize) speckles++;
        }
    free(seen);
    free(stack);
    q->nXRes = m->xres; q->nYRes = m->yres;
    q->dblBlackDensity = w && h ? (double)blacks / ((double)w * h) : 0;
    q->dwSpeckleCount = speckles;
    q->dwStreakCount = streaks;
    q->dwPeakRunLength = peak;
    q->dblAvgRunLength = runs ? (double)runpixels / runs : 0;
    q->dblTotalSkew = 0;
    q->nXPixelSize = w; q->nYPixelSize = h;
    RET(OK);
}
