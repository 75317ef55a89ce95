/*
 * Stand-in for Windows' user32.dll, for PC Sweeper and its Setup under Mono on X11.
 * Built as libuser32.so, which Mono loads for DllImport("user32.dll"). Each export does its
 * work on the X display in $DISPLAY, through a connection of its own:
 *  - RegisterHotKey/UnregisterHotKey grab the key combination on the root window; a press posts
 *    WM_HOTKEY to the registering window the way Mono takes a posted message (a ClientMessage of
 *    type _SWF_PostMessageAtom: hwnd, msg, wParam, lParam).
 *  - RegisterWindowMessage(W) maps a name to an X atom, shared by every program on the display.
 *  - PostMessage(A/W) posts to one window, or to every top-level window for HWND_BROADCAST;
 *    WM_SYSCOMMAND/SC_MONITORPOWER/2 blanks the screen through the X screen saver instead.
 *  - GetLastInputInfo reads the idle time of the screen saver extension.
 *  - LockWorkStation blanks the screen and says "locked" on stderr.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <X11/extensions/scrnsaver.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <time.h>

#define WM_HOTKEY 0x312
#define WM_SYSCOMMAND 0x112
#define SC_MONITORPOWER 0xF170
#define HWND_BROADCAST 0xFFFF
#define MOD_ALT 1
#define MOD_CONTROL 2
#define MOD_SHIFT 4
#define MOD_WIN 8
#define MAX_HOTKEYS 64

typedef struct { uint32_t cbSize; uint32_t dwTime; } LASTINPUTINFO;
typedef struct { Window hwnd; int id; unsigned int mods; KeyCode key; } Hotkey;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static Hotkey hotkeys[MAX_HOTKEYS];
static int hotkey_count;
static int last_error;
static XErrorHandler previous_handler;
static pthread_t listener;
static int listening;
static uint32_t last_input;

/* Errors on this library's own connection are recorded, not fatal; others go on as before. */
static int on_error(Display *d, XErrorEvent *e)
{
    if (d == dpy) {
        last_error = e->error_code;
        return 0;
    }
    return previous_handler ? previous_handler(d, e) : 0;
}

/* Opens the connection on first use. Called with the lock held. */
static int connect_display(void)
{
    if (!dpy) {
        dpy = XOpenDisplay(NULL);
        if (dpy) previous_handler = XSetErrorHandler(on_error);
    }
    return dpy != NULL;
}

static void post_locked(Window window, long msg, long wparam, long lparam)
{
    XEvent ev = {0};
    ev.xclient.type = ClientMessage;
    ev.xclient.window = window;
    ev.xclient.message_type = XInternAtom(dpy, "_SWF_PostMessageAtom", False);
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = (long)window;
    ev.xclient.data.l[1] = msg;
    ev.xclient.data.l[2] = wparam;
    ev.xclient.data.l[3] = lparam;
    XSendEvent(dpy, window, False, NoEventMask, &ev);
}

static unsigned int x_modifiers(unsigned int mods)
{
    return ((mods & MOD_ALT) ? Mod1Mask : 0) | ((mods & MOD_CONTROL) ? ControlMask : 0) |
           ((mods & MOD_SHIFT) ? ShiftMask : 0) | ((mods & MOD_WIN) ? Mod4Mask : 0);
}

/* Caps Lock and Num Lock (Mod2) may be on or off when the combination is pressed. */
static const unsigned int lock_variants[] = {0, LockMask, Mod2Mask, LockMask | Mod2Mask};

static void grab(Hotkey *h, int on)
{
    Window root = DefaultRootWindow(dpy);
    for (int i = 0; i < 4; i++) {
        if (on)
            XGrabKey(dpy, h->key, h->mods | lock_variants[i], root, False, GrabModeAsync, GrabModeAsync);
        else
            XUngrabKey(dpy, h->key, h->mods | lock_variants[i], root);
    }
}

static void *listen_for_hotkeys(void *unused)
{
    (void)unused;
    for (;;) {
        struct pollfd p = {ConnectionNumber(dpy), POLLIN, 0};
        poll(&p, 1, 250);
        pthread_mutex_lock(&lock);
        while (XPending(dpy)) {
            XEvent ev;
            XNextEvent(dpy, &ev);
            if (ev.type != KeyPress) continue;
            unsigned int state = ev.xkey.state & (ShiftMask | ControlMask | Mod1Mask | Mod4Mask);
            for (int i = 0; i < hotkey_count; i++)
                if (hotkeys[i].key == ev.xkey.keycode && hotkeys[i].mods == state)
                    post_locked(hotkeys[i].hwnd, WM_HOTKEY, hotkeys[i].id, 0);
            XFlush(dpy);
        }
        pthread_mutex_unlock(&lock);
    }
    return NULL;
}

int RegisterHotKey(void *hwnd, int id, unsigned int mods, unsigned int vk)
{
    KeySym sym = 0;
    if (vk >= 'A' && vk <= 'Z') sym = XK_a + (vk - 'A');
    else if (vk >= '0' && vk <= '9') sym = XK_0 + (vk - '0');
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (sym && hotkey_count < MAX_HOTKEYS && connect_display()) {
        Hotkey h = {(Window)(uintptr_t)hwnd, id, x_modifiers(mods), XKeysymToKeycode(dpy, sym)};
        last_error = 0;
        grab(&h, 1);
        XSync(dpy, False);
        /* BadAccess: another client holds the combination, as Windows refuses it. */
        ok = last_error == 0;
        if (ok) hotkeys[hotkey_count++] = h;
        else { grab(&h, 0); XSync(dpy, False); }
        if (ok && !listening) listening = pthread_create(&listener, NULL, listen_for_hotkeys, NULL) == 0;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int UnregisterHotKey(void *hwnd, int id)
{
    int found = 0;
    pthread_mutex_lock(&lock);
    for (int i = 0; i < hotkey_count; i++) {
        if (hotkeys[i].hwnd == (Window)(uintptr_t)hwnd && hotkeys[i].id == id) {
            grab(&hotkeys[i], 0);
            XFlush(dpy);
            hotkeys[i] = hotkeys[--hotkey_count];
            found = 1;
            break;
        }
    }
    pthread_mutex_unlock(&lock);
    return found;
}

/* The name arrives as UTF-16 (CharSet.Unicode); the same name gives the same number everywhere. */
unsigned int RegisterWindowMessageW(const uint16_t *name)
{
    char utf8[1024];
    size_t n = 0;
    for (; *name && n < sizeof utf8 - 4; name++) {
        uint16_t c = *name;
        if (c < 0x80) utf8[n++] = (char)c;
        else if (c < 0x800) { utf8[n++] = (char)(0xC0 | c >> 6); utf8[n++] = (char)(0x80 | (c & 0x3F)); }
        else { utf8[n++] = (char)(0xE0 | c >> 12); utf8[n++] = (char)(0x80 | (c >> 6 & 0x3F)); utf8[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    utf8[n] = 0;
    unsigned int msg = 0;
    pthread_mutex_lock(&lock);
    if (connect_display()) msg = 0xC000 + (unsigned int)(XInternAtom(dpy, utf8, False) % 0x4000);
    pthread_mutex_unlock(&lock);
    return msg;
}

unsigned int RegisterWindowMessage(const uint16_t *name) { return RegisterWindowMessageW(name); }

static void blank_screen(const char *what)
{
    XForceScreenSaver(dpy, ScreenSaverActive);
    XFlush(dpy);
    fprintf(stderr, "user32 stand-in: %s\n", what);
}

/* A Mono top-level window is root -> whole window -> client window; the hwnd is the client. */
static void broadcast_locked(long msg, long wparam, long lparam)
{
    Window root, parent, *tops = NULL, *inner = NULL;
    unsigned int ntops = 0, ninner = 0;
    if (!XQueryTree(dpy, DefaultRootWindow(dpy), &root, &parent, &tops, &ntops)) return;
    for (unsigned int i = 0; i < ntops; i++) {
        if (XQueryTree(dpy, tops[i], &root, &parent, &inner, &ninner) && ninner > 0)
            post_locked(inner[0], msg, wparam, lparam);
        else
            post_locked(tops[i], msg, wparam, lparam);
        if (inner) { XFree(inner); inner = NULL; }
    }
    if (tops) XFree(tops);
}

int PostMessageW(void *hwnd, unsigned int msg, intptr_t wparam, intptr_t lparam)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (connect_display()) {
        last_error = 0;
        if (msg == WM_SYSCOMMAND && (wparam & 0xFFF0) == SC_MONITORPOWER && lparam == 2)
            blank_screen("display off");
        else if ((uintptr_t)hwnd == HWND_BROADCAST)
            broadcast_locked(msg, wparam, lparam);
        else
            post_locked((Window)(uintptr_t)hwnd, msg, wparam, lparam);
        XSync(dpy, False);
        ok = last_error == 0;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int PostMessage(void *hwnd, unsigned int msg, intptr_t wparam, intptr_t lparam) { return PostMessageW(hwnd, msg, wparam, lparam); }
int PostMessageA(void *hwnd, unsigned int msg, intptr_t wparam, intptr_t lparam) { return PostMessageW(hwnd, msg, wparam, lparam); }

/* The time of the last input on the clock of Environment.TickCount (CLOCK_MONOTONIC, ms). The
   coarse clock is never ahead of it, so the caller's later TickCount is never behind the answer. */
int GetLastInputInfo(LASTINPUTINFO *info)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    XScreenSaverInfo *ss = connect_display() ? XScreenSaverAllocInfo() : NULL;
    if (ss && XScreenSaverQueryInfo(dpy, DefaultRootWindow(dpy), ss)) {
        struct timespec now;
        clock_gettime(CLOCK_MONOTONIC_COARSE, &now);
        uint64_t now_ms = (uint64_t)now.tv_sec * 1000 + (uint64_t)now.tv_nsec / 1000000;
        /* Recomputed from the idle time, the same input can come out a few ms apart: an answer
           within 100 ms of the last one stands for the same input. */
        uint32_t last = (uint32_t)(now_ms - ss->idle);
        if ((uint32_t)(last - last_input) > 100 && (uint32_t)(last_input - last) > 100) last_input = last;
        info->dwTime = last_input;
        ok = 1;
    }
    if (ss) XFree(ss);
    pthread_mutex_unlock(&lock);
    return ok;
}

int LockWorkStation(void)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (connect_display()) {
        blank_screen("locked");
        ok = 1;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}
