/*
 * Stand-in for the Windows DLLs user32.dll and gdi32.dll, as far as
 * mod_Form.vb calls them: GetWindowRect, GetParent, GetDC, ReleaseDC,
 * GetClassNameA (user32) and GetDeviceCaps (gdi32), for Mono's X11 driver.
 *
 * A window handle is what Mono gives out as Control.Handle: the control's
 * client X window. Its X parent is the control's whole window, which holds
 * the non-client area Mono draws (title bar and borders of an MDI child,
 * the 3D border of the MDI client). A child control's whole window sits in
 * its parent control's client window; a top-level form's whole window sits
 * on the root window (or in a window manager's frame).
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <string.h>

#define LOGPIXELSX 88
#define LOGPIXELSY 90

static Display *dpy;

/* Our own connection to the X server Mono uses (DISPLAY). */
static Display *display(void)
{
    if (!dpy)
        dpy = XOpenDisplay(NULL);
    return dpy;
}

/* The X parent of window w, 0 if there is none. */
static Window parent_of(Window w)
{
    Window root, parent, *children;
    unsigned int n;

    if (!XQueryTree(dpy, w, &root, &parent, &children, &n))
        return 0;
    if (children)
        XFree(children);
    return parent;
}

/* Outer rectangle in screen pixels (left, top, right, bottom): the whole window,
   or for a top-level form the window manager's frame around it, if there is one. */
int GetWindowRect(int hWnd, int *rect)
{
    Window outer, p, child;
    XWindowAttributes a;
    int x, y;

    if (!hWnd || !display())
        return 0;
    outer = parent_of(hWnd);
    p = outer ? parent_of(outer) : 0;
    if (p && p != DefaultRootWindow(dpy) && parent_of(p) == DefaultRootWindow(dpy))
        outer = p;
    if (!outer || !XGetWindowAttributes(dpy, outer, &a))
        return 0;
    XTranslateCoordinates(dpy, outer, a.root, 0, 0, &x, &y, &child);
    rect[0] = x;
    rect[1] = y;
    rect[2] = x + a.width;
    rect[3] = y + a.height;
    return 1;
}

/* Handle of the parent control (for an MDI child: the MdiClient), 0 for a top-level form. */
int GetParent(int hWnd)
{
    Window root, whole, p;

    if (!hWnd || !display())
        return 0;
    root = DefaultRootWindow(dpy);
    whole = parent_of(hWnd);
    p = whole ? parent_of(whole) : 0;
    /* p is the root window, or a window manager's frame, whose parent is the root */
    if (!p || p == root || parent_of(p) == root)
        return 0;
    return (int)p;
}

/* A device context here only names the screen: its number plus 1. */
int GetDC(int hWnd)
{
    if (!display())
        return 0;
    return DefaultScreen(dpy) + 1;
}

int ReleaseDC(int hWnd, int hdc)
{
    return 1;
}

/* Dots per inch of the X screen, from its size in pixels and millimetres. */
int GetDeviceCaps(int hdc, int nIndex)
{
    int s = hdc - 1;

    if (!hdc || !display())
        return 0;
    if (nIndex == LOGPIXELSX)
        return (int)(DisplayWidth(dpy, s) * 25.4 / DisplayWidthMM(dpy, s) + 0.5);
    if (nIndex == LOGPIXELSY)
        return (int)(DisplayHeight(dpy, s) * 25.4 / DisplayHeightMM(dpy, s) + 0.5);
    return 0;
}

/* The window's X class (WM_CLASS) if it has one; returns the characters copied. */
int GetClassNameA(int hWnd, char *lpClassName, int nMaxCount)
{
    XClassHint hint;
    int n;

    if (!hWnd || nMaxCount < 1 || !display())
        return 0;
    if (!XGetClassHint(dpy, parent_of(hWnd), &hint))
        return 0;
    n = strlen(hint.res_class);
    if (n > nMaxCount - 1)
        n = nMaxCount - 1;
    memcpy(lpClassName, hint.res_class, n);
    lpClassName[n] = '\0';
    XFree(hint.res_name);
    XFree(hint.res_class);
    return n;
}
