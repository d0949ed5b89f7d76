/*
 * Stand-in for the user32.dll and kernel32.dll entries that the program calls, answered from X.
 * The console window is the terminal's X window named by WINDOWID (xterm sets it); a "window" is an
 * X window id, and its top-level is its ancestor just below the root. Built to libuser32.so: Mono
 * finds user32.dll as libuser32.so on LD_LIBRARY_PATH, and kernel32's entry only through LD_PRELOAD.
 * Both UI threads call in at once, so every Xlib call runs under one lock on one connection.
 */
#include <X11/Xlib.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>

typedef struct { int32_t Left, Top, Right, Bottom; } RECT;

#define GW_HWNDPREV 3

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *dpy;
static int (*next_handler)(Display *, XErrorEvent *);

/* Errors on this connection (a window gone between two requests) are this file's own; the rest go
 * on to the handler that was there before. */
static int on_error(Display *d, XErrorEvent *e)
{
    if (d == dpy || !next_handler) return 0;
    return next_handler(d, e);
}

static Display *begin(void)
{
    pthread_mutex_lock(&lock);
    if (!dpy) dpy = XOpenDisplay(NULL);
    if (dpy) {
        int (*h)(Display *, XErrorEvent *) = XSetErrorHandler(on_error);
        if (h != on_error) next_handler = h;
    }
    return dpy;
}

static void end(void)
{
    if (dpy) XSync(dpy, False);
    pthread_mutex_unlock(&lock);
}

static Window toplevel(Window w)
{
    Window root, parent, *children;
    unsigned int n;
    while (w && XQueryTree(dpy, w, &root, &parent, &children, &n)) {
        if (children) XFree(children);
        if (parent == root) return w;
        w = parent;
    }
    return 0;
}

intptr_t GetConsoleWindow(void)
{
    const char *id = getenv("WINDOWID");
    return id ? (intptr_t)strtoul(id, NULL, 0) : 0;
}

int GetWindowRect(intptr_t hwnd, RECT *rect)
{
    int ok = 0;
    if (begin()) {
        Window top = toplevel((Window)hwnd), child;
        XWindowAttributes a;
        int x, y;
        if (top && XGetWindowAttributes(dpy, top, &a)
            && XTranslateCoordinates(dpy, top, a.root, 0, 0, &x, &y, &child)) {
            /* Win32's window rectangle takes in the frame, as X's border. */
            rect->Left = x - a.border_width;
            rect->Top = y - a.border_width;
            rect->Right = x + a.width + a.border_width;
            rect->Bottom = y + a.height + a.border_width;
            ok = 1;
        }
    }
    end();
    return ok;
}

intptr_t GetWindow(intptr_t hwnd, unsigned int cmd)
{
    Window found = 0, root, parent, *children = NULL;
    unsigned int n, i;
    if (begin() && cmd == GW_HWNDPREV) {
        Window top = toplevel((Window)hwnd);
        /* XQueryTree lists the root's children from the bottom of the stack to the top. */
        if (top && XQueryTree(dpy, DefaultRootWindow(dpy), &root, &parent, &children, &n)) {
            for (i = 0; i + 1 < n; i++)
                if (children[i] == top) found = children[i + 1];
            if (children) XFree(children);
        }
    }
    end();
    return (intptr_t)found;
}

int IsWindowVisible(intptr_t hwnd)
{
    XWindowAttributes a;
    int visible = begin() && XGetWindowAttributes(dpy, (Window)hwnd, &a) && a.map_state == IsViewable;
    end();
    return visible;
}

/* Win32's meaning: hwnd goes directly below hWndInsertAfter, or on top of the stack when that is
 * HWND_TOP (0). Moving and sizing are the form's own. */
int SetWindowPos(intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, unsigned int flags)
{
    int ok = 0;
    if (begin()) {
        Window top = toplevel((Window)hwnd), sibling = toplevel((Window)after);
        if (top && sibling && top != sibling) {
            XWindowChanges c;
            c.sibling = sibling;
            c.stack_mode = Below;
            XConfigureWindow(dpy, top, CWSibling | CWStackMode, &c);
        } else if (top && !after) {
            XRaiseWindow(dpy, top);
        }
        ok = top && (sibling || !after);
    }
    end();
    return ok;
}

/* WM_SETICON is the only message sent; X has no console icon to set. */
intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    return 0;
}
