/*
 * Stand-in for the user32.dll and gdi32.dll functions that the engine declares, for running it
 * under Mono on X11, where Windows' DLLs are not to be had. It is not Windows: a window handle is
 * the control's client X window (as under Mono's X11 driver), whose X parent is the whole window,
 * frame included; a device context is a libgdiplus GpGraphics (what Mono's Graphics.FromHdc
 * takes), and no window message is ever delivered.
 *
 * Real: window rectangles, ClientToScreen, and DCX_WINDOW device contexts of the whole window, GetDC on the client
 * window, memory device contexts, BitBlt from a memory DC to a window, GetWindowText (the whole
 * window's WM_NAME, where Mono keeps a control's Text), and RedrawWindow/UpdateWindow, which ask X
 * for an exposure so Mono repaints.
 * Hooks are kept and dropped as Windows would, but only CallCbtHook (this file's own export)
 * calls them: it plays Windows' part for tests. Everything else gives a neutral answer.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>

typedef void GpGraphics;
typedef void GpBitmap;
extern int GdipCreateFromXDrawable_linux(Drawable d, Display *dpy, GpGraphics **graphics);
extern int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, GpBitmap **bitmap);
extern int GdipGetImageGraphicsContext(GpBitmap *image, GpGraphics **graphics);
extern int GdipDrawImageRectRectI(GpGraphics *g, GpBitmap *image, int dx, int dy, int dw, int dh,
                                  int sx, int sy, int sw, int sh, int unit, void *attributes, void *callback, void *data);
extern int GdipDeleteGraphics(GpGraphics *g);
extern int GdipDisposeImage(GpBitmap *image);

#define PixelFormat32bppARGB 0x26200A
#define UnitPixel 2
#define RDW_FRAME 0x400
#define DCX_WINDOW 0x1
#define WH_CBT 5
#define MAX_NAMES 256

typedef struct { int left, top, right, bottom; } RECT;
typedef intptr_t (*HOOKPROC)(int code, intptr_t wParam, intptr_t lParam);

/* A device context: the graphics, and either the window it draws on or the bitmap behind it. */
typedef struct { GpGraphics *g; Window window; GpBitmap *bitmap; } DC;

static Display *dpy;
static DC *dcs;
static int dc_count;
static HOOKPROC cbt_hook;
static struct { Window window; char name[64]; } names[MAX_NAMES];
static int name_count;

static Display *display(void)
{
    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

/* The DC of graphics g; g NULL finds a free slot. */
static DC *slot(GpGraphics *g)
{
    for (int i = 0; i < dc_count; i++)
        if (dcs[i].g == g)
            return &dcs[i];
    return NULL;
}

static DC *find_dc(GpGraphics *g)
{
    return g ? slot(g) : NULL;
}

/* Kept until released, as Windows keeps them: callers that never release a DC only use memory. */
static DC *add_dc(GpGraphics *g, Window window, GpBitmap *bitmap)
{
    DC *dc = slot(NULL);
    if (!dc) {
        DC *grown = realloc(dcs, (dc_count + 16) * sizeof *dcs);
        if (!grown)
            return NULL;
        memset(grown + dc_count, 0, 16 * sizeof *dcs);
        dcs = grown;
        dc = &dcs[dc_count];
        dc_count += 16;
    }
    dc->g = g;
    dc->window = window;
    dc->bitmap = bitmap;
    return dc;
}

/* ---- window rectangles ---- */

/* The whole window, frame included, of a control's client window: its X parent, unless that is the root. */
static Window whole_window(Window window)
{
    Window root, parent = 0, *children = NULL;
    unsigned int count;
    if (!XQueryTree(dpy, window, &root, &parent, &children, &count))
        return window;
    if (children)
        XFree(children);
    return parent && parent != root ? parent : window;
}

/* The rectangle of an X window in screen coordinates. */
static int window_rect(Window window, RECT *rect)
{
    Window root, child;
    int x, y;
    unsigned int w, h, border, depth;
    if (!XGetGeometry(dpy, window, &root, &x, &y, &w, &h, &border, &depth))
        return 0;
    if (!XTranslateCoordinates(dpy, window, root, 0, 0, &x, &y, &child))
        return 0;
    rect->left = x;
    rect->top = y;
    rect->right = x + (int)w;
    rect->bottom = y + (int)h;
    return 1;
}

int GetWindowRect(Window window, RECT *rect)
{
    if (!window || !display())
        return 0;
    return window_rect(whole_window(window), rect);
}

int ClientToScreen(Window window, int *point)
{
    Window child;
    if (!window || !display())
        return 0;
    return XTranslateCoordinates(dpy, window, DefaultRootWindow(dpy), point[0], point[1], &point[0], &point[1], &child);
}

int OffsetRect(RECT *rect, int dx, int dy)
{
    rect->left += dx;
    rect->right += dx;
    rect->top += dy;
    rect->bottom += dy;
    return 1;
}

/* ---- device contexts ---- */

GpGraphics *GetDC(Window window)
{
    GpGraphics *g = NULL;
    if (!display())
        return NULL;
    if (!window)
        window = DefaultRootWindow(dpy);
    if (GdipCreateFromXDrawable_linux(window, dpy, &g) != 0)
        return NULL;
    if (!add_dc(g, window, NULL)) {
        GdipDeleteGraphics(g);
        return NULL;
    }
    return g;
}

GpGraphics *GetDCEx(Window window, intptr_t clip, int flags)
{
    if ((flags & DCX_WINDOW) && window && display())
        window = whole_window(window);
    return GetDC(window);
}

int ReleaseDC(Window window, GpGraphics *g)
{
    DC *dc = find_dc(g);
    if (!dc || dc->bitmap)
        return 0;
    GdipDeleteGraphics(g);
    dc->g = NULL;
    XSync(dpy, False);
    return 1;
}

/* A 32bpp ARGB bitmap the size of the DC's window, and a graphics drawing on it. */
GpGraphics *CreateCompatibleDC(GpGraphics *g)
{
    DC *source = find_dc(g);
    RECT r = { 0, 0, 1, 1 };
    GpBitmap *bitmap = NULL;
    GpGraphics *mem = NULL;
    if (source && source->window)
        window_rect(source->window, &r);
    if (GdipCreateBitmapFromScan0(r.right - r.left, r.bottom - r.top, 0, PixelFormat32bppARGB, NULL, &bitmap) != 0)
        return NULL;
    if (GdipGetImageGraphicsContext(bitmap, &mem) != 0 || !add_dc(mem, 0, bitmap)) {
        if (mem)
            GdipDeleteGraphics(mem);
        GdipDisposeImage(bitmap);
        return NULL;
    }
    return mem;
}

/* The memory DC already owns its bitmap: these only hand out and take back a token. */
intptr_t CreateCompatibleBitmap(GpGraphics *g, int width, int height)
{
    static intptr_t tokens;
    return ++tokens;
}

intptr_t SelectObject(GpGraphics *g, intptr_t object)
{
    return object;
}

int DeleteObject(intptr_t object)
{
    return 1;
}

int BitBlt(GpGraphics *dest, int x, int y, int width, int height, GpGraphics *src, int sx, int sy, int rop)
{
    DC *from = find_dc(src), *to = find_dc(dest);
    if (from && from->bitmap && to && !to->bitmap)
        return GdipDrawImageRectRectI(dest, from->bitmap, x, y, width, height, sx, sy, width, height,
                                      UnitPixel, NULL, NULL, NULL) == 0;
    return 1;
}

int DeleteDC(GpGraphics *g)
{
    DC *dc = find_dc(g);
    if (!dc || !dc->bitmap)
        return 0;
    GdipDeleteGraphics(g);
    GdipDisposeImage(dc->bitmap);
    dc->g = NULL;
    return 1;
}

/* ---- repainting ---- */

static void expose(Window window)
{
    Window root;
    int x, y;
    unsigned int w, h, border, depth;
    XEvent e;
    if (!XGetGeometry(dpy, window, &root, &x, &y, &w, &h, &border, &depth))
        return;
    memset(&e, 0, sizeof e);
    e.xexpose.type = Expose;
    e.xexpose.display = dpy;
    e.xexpose.window = window;
    e.xexpose.width = (int)w;
    e.xexpose.height = (int)h;
    XSendEvent(dpy, window, False, ExposureMask, &e);
}

int RedrawWindow(Window window, RECT *update, intptr_t region, unsigned int flags)
{
    Window whole;
    if (!window || !display())
        return 0;
    expose(window);
    if ((flags & RDW_FRAME) && (whole = whole_window(window)) != window)
        expose(whole);
    XFlush(dpy);
    return 1;
}

int UpdateWindow(Window window)
{
    return RedrawWindow(window, NULL, 0, 0);
}

/* ---- hooks ---- */

intptr_t SetWindowsHookEx(int id, HOOKPROC proc, intptr_t module, int thread)
{
    if (id != WH_CBT)
        return 0;
    cbt_hook = proc;
    return WH_CBT;
}

int UnhookWindowsHookEx(intptr_t hook)
{
    if (hook != WH_CBT || !cbt_hook)
        return 0;
    cbt_hook = NULL;
    return 1;
}

intptr_t CallNextHookEx(intptr_t hook, int code, intptr_t wParam, intptr_t lParam)
{
    return 0;
}

/* Copies text into a caller's buffer of size bytes (size >= 1), cut to fit, as Windows does; its length. */
static int copy_text(char *buffer, int size, const char *text)
{
    strncpy(buffer, text, size - 1);
    buffer[size - 1] = '\0';
    return (int)strlen(buffer);
}

int GetClassName(Window window, char *buffer, int size)
{
    if (size < 1)
        return 0;
    for (int i = 0; i < name_count; i++)
        if (names[i].window == window)
            return copy_text(buffer, size, names[i].name);
    return copy_text(buffer, size, "");
}

/* Windows' part: records the window's class name, then calls the WH_CBT procedure if one is set. */
intptr_t CallCbtHook(int code, Window window, const char *class_name)
{
    int i = 0;
    while (i < name_count && names[i].window != window)
        i++;
    if (i < MAX_NAMES) {
        names[i].window = window;
        strncpy(names[i].name, class_name, sizeof names[i].name - 1);
        if (i == name_count)
            name_count++;
    }
    return cbt_hook ? cbt_hook(code, (intptr_t)window, 0) : 0;
}

/* ---- neutral answers: no message is delivered ---- */

intptr_t SendMessage(intptr_t window, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
int PostMessage(intptr_t window, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
intptr_t DefWindowProc(intptr_t window, int msg, intptr_t wParam, intptr_t lParam) { return 0; }
int PeekMessage(void *msg, intptr_t window, int first, int last, int remove) { return 0; }
intptr_t SetTimer(intptr_t window, int id, int elapse, void *proc) { return id; }
int KillTimer(intptr_t window, int id) { return 1; }
int TrackMouseEvent(void *track) { return 1; }
short GetKeyState(int key) { return 0; }
int IsWindowEnabled(intptr_t window) { return 1; }
int IsZoomed(intptr_t window) { return 0; }
int GetWindowLong(intptr_t window, int index) { return 0; }
int GetScrollBarInfo(intptr_t window, int object, void *info) { return 0; }

/* The WM_NAME of the whole window, where Mono keeps each control's Text. */
int GetWindowText(Window window, char *buffer, int size)
{
    char *name = NULL;
    int length;
    if (size < 1)
        return 0;
    if (!window || !display() || !XFetchName(dpy, whole_window(window), &name) || !name)
        return copy_text(buffer, size, "");
    length = copy_text(buffer, size, name);
    XFree(name);
    return length;
}

/* Windows' default scroll bar sizes. */
int GetSystemMetrics(int index)
{
    switch (index) {
    case 2:  /* SM_CXVSCROLL */
    case 3:  /* SM_CYHSCROLL */
    case 20: /* SM_CYVSCROLL */
    case 21: /* SM_CXHSCROLL */
        return 17;
    }
    return 0;
}
