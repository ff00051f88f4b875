/* Stand-in for the two user32.dll functions that the hotkey overlay calls (FindWindowA and
 * IsWindowVisible), written on X11 for running under Mono on Linux. Built as libuser32.so,
 * which Mono loads for "user32.dll" from LD_LIBRARY_PATH. A window handle is an X11 window id. */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <string.h>

static Display *display;

/* A window can go away while it is looked at; such errors are skipped, not fatal. */
static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

static Display *open_display(void)
{
    if (!display) display = XOpenDisplay(NULL);
    return display;
}

static int matches(Window w, const char *cls, const char *title)
{
    int found = 1;
    if (cls) {
        XClassHint hint = {0};
        found = XGetClassHint(display, w, &hint) &&
                ((hint.res_name && !strcmp(hint.res_name, cls)) || (hint.res_class && !strcmp(hint.res_class, cls)));
        if (hint.res_name) XFree(hint.res_name);
        if (hint.res_class) XFree(hint.res_class);
    }
    if (found && title) {
        char *name = NULL;
        found = XFetchName(display, w, &name) && name && !strcmp(name, title);
        if (name) XFree(name);
    }
    return found;
}

static Window find(Window w, const char *cls, const char *title)
{
    Window root, parent, *children = NULL, hit = 0;
    unsigned int n = 0, i;
    if (matches(w, cls, title)) return w;
    if (!XQueryTree(display, w, &root, &parent, &children, &n)) return 0;
    for (i = 0; i < n && !hit; i++) hit = find(children[i], cls, title);
    if (children) XFree(children);
    return hit;
}

int FindWindowA(const char *cls, const char *title)
{
    Window hit;
    int (*previous)(Display *, XErrorEvent *);
    if (!open_display()) return 0;
    previous = XSetErrorHandler(ignore_error);
    hit = find(DefaultRootWindow(display), cls, title);
    XSync(display, False);
    XSetErrorHandler(previous);
    return (int)hit;
}

int IsWindowVisible(int hwnd)
{
    XWindowAttributes attributes;
    int viewable;
    int (*previous)(Display *, XErrorEvent *);
    if (!open_display()) return 0;
    previous = XSetErrorHandler(ignore_error);
    viewable = XGetWindowAttributes(display, (Window)hwnd, &attributes) && attributes.map_state == IsViewable;
    XSync(display, False);
    XSetErrorHandler(previous);
    return viewable;
}
