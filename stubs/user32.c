/* Stand-in for user32.dll (loaded by Mono as libuser32.so through LD_LIBRARY_PATH).
 * The Win32 window manager is not rebuilt: SetWindowPos, ShowWindow, FlashWindowEx,
 * AttachThreadInput and GetWindowThreadProcessId print one line to stderr and succeed.
 * GetForegroundWindow, GetWindowRect and GetLastInputInfo answer from the X server. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <time.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct { uint32_t cbSize; void *hwnd; uint32_t dwFlags, uCount, dwTimeout; } FLASHWINFO;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { uint32_t cbSize, dwTime; } LASTINPUTINFO;

static Display *display(void) {
    static Display *dpy;
    if (!dpy) dpy = XOpenDisplay(NULL);
    return dpy;
}

static int x_failed;
static int on_x_error(Display *d, XErrorEvent *e) { (void)d; (void)e; x_failed = 1; return 0; }

int SetWindowPos(void *hwnd, intptr_t after, int x, int y, int cx, int cy, uint32_t flags) {
    fprintf(stderr, "user32 stand-in: SetWindowPos hwnd=%p insertAfter=%ld x=%d y=%d cx=%d cy=%d flags=0x%x\n",
            hwnd, (long)after, x, y, cx, cy, flags);
    return 1;
}

int ShowWindow(void *hwnd, int cmd) {
    fprintf(stderr, "user32 stand-in: ShowWindow hwnd=%p cmd=%d\n", hwnd, cmd);
    return 1;
}

int FlashWindowEx(FLASHWINFO *info) {
    fprintf(stderr, "user32 stand-in: FlashWindowEx hwnd=%p flags=0x%x count=%u timeout=%u\n",
            info->hwnd, info->dwFlags, info->uCount, info->dwTimeout);
    return 1;
}

int AttachThreadInput(int attach, int attachTo, int doAttach) {
    fprintf(stderr, "user32 stand-in: AttachThreadInput %d -> %d attach=%d\n", attach, attachTo, doAttach);
    return 1;
}

int GetWindowThreadProcessId(void *hwnd, int *pid) {
    fprintf(stderr, "user32 stand-in: GetWindowThreadProcessId hwnd=%p\n", hwnd);
    if (pid) *pid = getpid();
    return gettid();
}

intptr_t GetForegroundWindow(void) {
    Display *dpy = display();
    Window focus = None;
    int revert;
    if (!dpy) return 0;
    XGetInputFocus(dpy, &focus, &revert);
    /* The root window holds the focus when no application window does. */
    return (focus == None || focus == PointerRoot || focus == DefaultRootWindow(dpy)) ? 0 : (intptr_t)focus;
}

int GetWindowRect(intptr_t hwnd, RECT *rect) {
    Display *dpy = display();
    Window root, child;
    int x, y, rx, ry;
    unsigned int w, h, border, depth;
    if (!dpy || !hwnd) return 0;
    XErrorHandler previous = XSetErrorHandler(on_x_error);
    x_failed = 0;
    int ok = XGetGeometry(dpy, (Window)hwnd, &root, &x, &y, &w, &h, &border, &depth)
          && XTranslateCoordinates(dpy, (Window)hwnd, root, 0, 0, &rx, &ry, &child);
    XSync(dpy, False);
    XSetErrorHandler(previous);
    if (!ok || x_failed) return 0;
    rect->left = rx;
    rect->top = ry;
    rect->right = rx + (int)w;
    rect->bottom = ry + (int)h;
    return 1;
}

/* dwTime is the tick of the last input on the clock of Mono's Environment.TickCount, which reads
 * CLOCK_MONOTONIC_COARSE (the finer CLOCK_MONOTONIC runs a few ms ahead of it). */
int GetLastInputInfo(LASTINPUTINFO *info) {
    Display *dpy = display();
    XScreenSaverInfo saver;
    struct timespec now;
    if (!dpy || !XScreenSaverQueryInfo(dpy, DefaultRootWindow(dpy), &saver)) return 0;
    clock_gettime(CLOCK_MONOTONIC_COARSE, &now);
    uint64_t nowMs = (uint64_t)now.tv_sec * 1000 + (uint64_t)now.tv_nsec / 1000000;
    info->dwTime = (uint32_t)(nowMs - saver.idle);
    return 1;
}
