/* Stand-in for user32.dll (a Windows DLL, not on Mono): the three calls PhonePop and IdleTime
 * make, answered from the X server. Built as libuser32.so, which Mono loads for "user32". */
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>
#include <time.h>

typedef struct { unsigned int cbSize; unsigned int dwTime; } LASTINPUTINFO;

static Display *display(void)
{
    static Display *d;
    if (!d) d = XOpenDisplay(NULL);
    return d;
}

static int ignore(Display *d, XErrorEvent *e) { (void)d; (void)e; return 0; }

/* The window that has the input focus. */
int GetForegroundWindow(void)
{
    Window w = None;
    int revert;
    if (display()) XGetInputFocus(display(), &w, &revert);
    return (int)w;
}

/* Raises the window and gives it the focus; a window that is gone is ignored. */
int SetForegroundWindow(int hwnd)
{
    XErrorHandler old;
    if (!display() || hwnd <= PointerRoot) return 0;
    old = XSetErrorHandler(ignore);
    XRaiseWindow(display(), (Window)hwnd);
    XSetInputFocus(display(), (Window)hwnd, RevertToParent, CurrentTime);
    XSync(display(), False);
    XSetErrorHandler(old);
    return 1;
}

/* The time of the last input, on the clock of Environment.TickCount (milliseconds since boot). */
int GetLastInputInfo(LASTINPUTINFO *info)
{
    XScreenSaverInfo saver;
    struct timespec now;
    if (!display() || !XScreenSaverQueryInfo(display(), DefaultRootWindow(display()), &saver)) return 0;
    clock_gettime(CLOCK_MONOTONIC, &now);
    info->dwTime = (unsigned int)(now.tv_sec * 1000 + now.tv_nsec / 1000000 - saver.idle);
    return 1;
}
