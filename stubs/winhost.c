/* Stand-in for the parts of Windows' GDI32 and kernel32.dll that src/Module1.vb calls, for Mono on X11.
   Module1 keeps handles in 32-bit Integers, so every object lives in one block mapped below 2^31;
   a bitmap handle is a copy of a libgdiplus GpBitmap, which Mono's Bitmap.FromHbitmap clones. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <malloc.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>

typedef struct { uint32_t version; void *callback; int noThread, noCodecs; } GdiplusStartupInput;
int GdiplusStartup(uintptr_t *token, const GdiplusStartupInput *input, void *output);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);

typedef struct { Display *display; int selected; } DC;
typedef struct { int width; uint32_t *pixels; } Pixels; /* stands just before the GpBitmap copy */

static char *next, *end;

static void *low_alloc(size_t size)
{
    if (!next) {
        next = mmap((void *)0x10000000, 1 << 24, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
        if (next == MAP_FAILED) return next = NULL;
        end = next + (1 << 24);
    }
    size = (size + 15) & ~(size_t)15;
    if (next + size > end) return NULL;
    next += size;
    return next - size;
}

int CreateDCA(const char *driver, const char *device, const char *output, const void *init)
{
    DC *dc = low_alloc(sizeof(DC));
    if (!dc || !(dc->display = XOpenDisplay(NULL))) return 0;
    return (int)(intptr_t)dc;
}

int CreateCompatibleDC(int hdc)
{
    DC *dc = low_alloc(sizeof(DC));
    if (!dc) return 0;
    dc->display = hdc ? ((DC *)(intptr_t)hdc)->display : NULL;
    return (int)(intptr_t)dc;
}

int CreateCompatibleBitmap(int hdc, int width, int height)
{
    static uintptr_t token;
    GdiplusStartupInput input = { 1, NULL, 0, 0 };
    void *output[2], *bitmap;
    uint32_t *pixels = calloc((size_t)width * height, 4);
    if (!token && GdiplusStartup(&token, &input, output) != 0) return 0;
    if (!pixels || GdipCreateBitmapFromScan0(width, height, width * 4, 0x22009, pixels, &bitmap) != 0) return 0;
    size_t size = malloc_usable_size(bitmap);
    Pixels *header = low_alloc(sizeof(Pixels) + size);
    if (!header) return 0;
    *header = (Pixels){ width, pixels };
    memcpy(header + 1, bitmap, size);
    return (int)(intptr_t)(header + 1);
}

int SelectObject(int hdc, int object)
{
    DC *dc = (DC *)(intptr_t)hdc;
    int old = dc->selected;
    dc->selected = object;
    return old;
}

int BitBlt(int dest, int x, int y, int width, int height, int source, int sx, int sy, unsigned rop)
{
    DC *from = (DC *)(intptr_t)source, *to = (DC *)(intptr_t)dest;
    Pixels *bitmap = (Pixels *)(intptr_t)to->selected - 1;
    XImage *image = XGetImage(from->display, DefaultRootWindow(from->display), sx, sy, width, height, AllPlanes, ZPixmap);
    if (!image) return 0;
    for (int j = 0; j < height; j++)
        for (int i = 0; i < width; i++)
            bitmap->pixels[(y + j) * bitmap->width + x + i] = XGetPixel(image, i, j);
    XDestroyImage(image);
    return 1;
}

int Wow64DisableWow64FsRedirection(void **old) { return 1; }

int Wow64RevertWow64FsRedirection(void *old) { return 1; }
