/* Stand-in for Windows' user32.dll, built as libuser32.so for Mono on Linux.
 * It answers the calls that src/ makes from the real top-level windows of the X display named by
 * DISPLAY, on its own Xlib connection (XTEST for keys). A handle is the X id of a child of the
 * root window. With no window manager on Xvfb, it does the manager's part itself and keeps the
 * state on the window: WM_STATE for minimized, _NET_WM_STATE for maximized, and the normal
 * rectangle of a maximized window in _USER32_NORMAL_RECT. */
#include <stdint.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef int (*EnumWindowsProc)(Window hwnd, intptr_t lparam);

#define SW_MAXIMIZE 3
#define SW_MINIMIZE 6
#define SW_RESTORE 9
#define SWP_NOZORDER 0x4
#define SWP_NOACTIVATE 0x10
#define WM_CLOSE 0x10
#define KEYEVENTF_KEYUP 0x2
#define VK_LWIN 0x5B

static Display *dpy;
static XErrorHandler previous;
static int failed;

static int on_error(Display *d, XErrorEvent *e) { (void)d; (void)e; failed = 1; return 0; }

/* Every call runs between begin and end: X errors (a stale handle) are caught, not fatal. */
static void begin(void) {
    if (!dpy) dpy = XOpenDisplay(NULL);
    failed = 0;
    previous = XSetErrorHandler(on_error);
}

static int end(int result) {
    XSync(dpy, False);
    XSetErrorHandler(previous);
    return failed ? 0 : result;
}

static Atom atom(const char *name) { return XInternAtom(dpy, name, False); }

static long *get_longs(Window w, const char *name, Atom type, unsigned long *count) {
    Atom actual; int format; unsigned long after; unsigned char *data = NULL;
    *count = 0;
    if (XGetWindowProperty(dpy, w, atom(name), 0, 64, False, type, &actual, &format, count, &after, &data) != Success
        || actual != type || format != 32) {
        if (data) XFree(data);
        *count = 0;
        return NULL;
    }
    return (long *)data;
}

static void set_longs(Window w, const char *name, Atom type, long *values, int count) {
    XChangeProperty(dpy, w, atom(name), type, 32, PropModeReplace, (unsigned char *)values, count);
}

static int iconic(Window w) {
    unsigned long n; long *state = get_longs(w, "WM_STATE", atom("WM_STATE"), &n);
    int result = n > 0 && state[0] == IconicState;
    if (state) XFree(state);
    return result;
}

static int zoomed(Window w) {
    unsigned long n; long *states = get_longs(w, "_NET_WM_STATE", XA_ATOM, &n);
    int result = 0;
    for (unsigned long i = 0; i < n; i++)
        if ((Atom)states[i] == atom("_NET_WM_STATE_MAXIMIZED_VERT")) result = 1;
    if (states) XFree(states);
    return result;
}

static void set_wm_state(Window w, long state) {
    long values[2] = { state, None };
    set_longs(w, "WM_STATE", atom("WM_STATE"), values, 2);
}

int EnumWindows(EnumWindowsProc callback, intptr_t lparam) {
    Window root, parent, *children = NULL; unsigned int n = 0;
    begin();
    XQueryTree(dpy, DefaultRootWindow(dpy), &root, &parent, &children, &n);
    end(1);
    for (unsigned int i = 0; i < n && callback(children[i], lparam); i++) {}
    if (children) XFree(children);
    return 1;
}

int IsWindow(Window w) {
    XWindowAttributes a;
    begin();
    return end(XGetWindowAttributes(dpy, w, &a) != 0);
}

int IsWindowVisible(Window w) {
    XWindowAttributes a;
    begin();
    int result = XGetWindowAttributes(dpy, w, &a) && (a.map_state != IsUnmapped || iconic(w));
    return end(result);
}

int IsIconic(Window w) { begin(); return end(iconic(w)); }

int IsZoomed(Window w) { begin(); return end(zoomed(w)); }

int GetWindowText(Window w, char *text, int max) {
    Atom actual; int format; unsigned long n = 0, after; unsigned char *data = NULL;
    XTextProperty name = {0}; char **list = NULL; int count = 0;
    if (max <= 0) return 0;
    text[0] = 0;
    begin();
    if (XGetWindowProperty(dpy, w, atom("_NET_WM_NAME"), 0, 1024, False, atom("UTF8_STRING"),
                           &actual, &format, &n, &after, &data) == Success && data && n > 0) {
        strncat(text, (char *)data, max - 1);
    } else if (XGetWMName(dpy, w, &name) && name.value                 /* WM_NAME may be Latin-1 */
               && Xutf8TextPropertyToTextList(dpy, &name, &list, &count) >= Success && count > 0) {
        strncat(text, list[0], max - 1);
    }
    if (data) XFree(data);
    if (name.value) XFree(name.value);
    if (list) XFreeStringList(list);
    end(1);
    return (int)strlen(text);
}

int GetWindowThreadProcessId(Window w, int32_t *pid) {
    unsigned long n;
    begin();
    long *value = get_longs(w, "_NET_WM_PID", XA_CARDINAL, &n);
    int result = n > 0 ? (int)value[0] : 0;
    if (value) XFree(value);
    end(1);
    if (pid) *pid = result;
    return result;
}

int GetWindowRect(Window w, RECT *rect) {
    XWindowAttributes a;
    begin();
    if (!XGetWindowAttributes(dpy, w, &a)) return end(0);
    rect->left = a.x; rect->top = a.y; rect->right = a.x + a.width; rect->bottom = a.y + a.height;
    return end(1);
}

static void activate(Window w, unsigned int flags) {
    if (!(flags & SWP_NOZORDER)) XRaiseWindow(dpy, w);
    if (!(flags & SWP_NOACTIVATE)) XSetInputFocus(dpy, w, RevertToParent, CurrentTime);
}

int SetWindowPos(Window w, Window after, int x, int y, int cx, int cy, unsigned int flags) {
    (void)after;
    begin();
    XMoveResizeWindow(dpy, w, x, y, cx, cy);
    activate(w, flags);
    return end(1);
}

int SetForegroundWindow(Window w) {
    begin();
    activate(w, 0);
    return end(1);
}

int ShowWindow(Window w, int command) {
    XWindowAttributes a;
    begin();
    if (!XGetWindowAttributes(dpy, w, &a)) return end(0);
    int was_visible = a.map_state != IsUnmapped;
    if (command == SW_MINIMIZE) {
        XUnmapWindow(dpy, w);
        set_wm_state(w, IconicState);
        return end(was_visible);
    }
    if (command == SW_MAXIMIZE && !zoomed(w)) {
        long normal[4] = { a.x, a.y, a.width, a.height };
        long states[2] = { atom("_NET_WM_STATE_MAXIMIZED_VERT"), atom("_NET_WM_STATE_MAXIMIZED_HORZ") };
        set_longs(w, "_USER32_NORMAL_RECT", XA_CARDINAL, normal, 4);
        set_longs(w, "_NET_WM_STATE", XA_ATOM, states, 2);
        XMoveResizeWindow(dpy, w, 0, 0, DisplayWidth(dpy, DefaultScreen(dpy)), DisplayHeight(dpy, DefaultScreen(dpy)));
    } else if (command == SW_RESTORE && zoomed(w)) {
        unsigned long n; long *normal = get_longs(w, "_USER32_NORMAL_RECT", XA_CARDINAL, &n);
        if (n == 4) XMoveResizeWindow(dpy, w, normal[0], normal[1], normal[2], normal[3]);
        if (normal) XFree(normal);
        XDeleteProperty(dpy, w, atom("_NET_WM_STATE"));
    }
    XMapWindow(dpy, w);
    set_wm_state(w, NormalState);
    return end(was_visible);
}

static int close_message(Window w, int msg) {
    if (msg != WM_CLOSE) return 0; /* WM_GETICON: an X window has no icon handle */
    XEvent e;
    begin();
    memset(&e, 0, sizeof e);
    e.xclient.type = ClientMessage;
    e.xclient.window = w;
    e.xclient.message_type = atom("WM_PROTOCOLS");
    e.xclient.format = 32;
    e.xclient.data.l[0] = atom("WM_DELETE_WINDOW");
    e.xclient.data.l[1] = CurrentTime;
    XSendEvent(dpy, w, False, NoEventMask, &e);
    return end(1);
}

intptr_t SendMessage(Window w, int msg, intptr_t wparam, intptr_t lparam) {
    (void)wparam; (void)lparam;
    close_message(w, msg);
    return 0;
}

int PostMessage(Window w, int msg, intptr_t wparam, intptr_t lparam) {
    (void)wparam; (void)lparam;
    return close_message(w, msg);
}

/* An X window has no class icon: the forms fall back as their comments say. */
int GetClassLong(Window w, int index) { (void)w; (void)index; return 0; }
intptr_t GetClassLongPtr(Window w, int index) { (void)w; (void)index; return 0; }
intptr_t GetClassLongPtrW(Window w, int index) { (void)w; (void)index; return 0; }

void keybd_event(unsigned char vk, unsigned char scan, unsigned int flags, uintptr_t extra) {
    (void)scan; (void)extra;
    KeySym sym = vk == VK_LWIN ? XK_Super_L : (vk >= 'A' && vk <= 'Z') ? XK_a + (vk - 'A') : vk;
    begin();
    XTestFakeKeyEvent(dpy, XKeysymToKeycode(dpy, sym), !(flags & KEYEVENTF_KEYUP), CurrentTime);
    end(1);
}
