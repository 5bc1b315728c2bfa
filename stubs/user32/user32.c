/*
 * Stand-in for Windows' user32.dll GetLastInputInfo under Mono (mapped by the dllmap entry in
 * src/App.config). It is the one part of the project not in Visual Basic, because no Visual Basic
 * code can stand behind a P/Invoke. The last input time is worked out from the idle time that the
 * X server's screen-saver extension reports on DISPLAY, on the clock of Mono's Environment.TickCount
 * (CLOCK_MONOTONIC_COARSE), so that the caller's TickCount - dwTime is the idle time. The display
 * connection stays open: closing an X server's last connection resets it, idle time included.
 */
#include <time.h>
#include <X11/Xlib.h>
#include <X11/extensions/scrnsaver.h>

typedef struct {
    unsigned int cbSize;
    unsigned int dwTime;
} LASTINPUTINFO;

static Display *display;

/* Returns 0 (FALSE) when there is no display or no screen-saver extension. */
int GetLastInputInfo(LASTINPUTINFO *info)
{
    static XScreenSaverInfo *saver;
    struct timespec now;
    int eventBase, errorBase;

    if (display == NULL && (display = XOpenDisplay(NULL)) == NULL)
        return 0;
    if (saver == NULL)
        saver = XScreenSaverAllocInfo();
    if (!XScreenSaverQueryExtension(display, &eventBase, &errorBase)
        || !XScreenSaverQueryInfo(display, DefaultRootWindow(display), saver))
        return 0;
    clock_gettime(CLOCK_MONOTONIC_COARSE, &now);
    info->dwTime = (unsigned int)(now.tv_sec * 1000 + now.tv_nsec / 1000000 - saver->idle);
    return 1;
}
