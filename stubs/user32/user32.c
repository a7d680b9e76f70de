/*
 * Stand-in for Windows' user32.dll, built as libuser32.so over Xlib and the X-Resource
 * extension. Only the functions that the launcher declares, with its signatures: a window
 * handle is an X window id on the display that DISPLAY names.
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>
#include <X11/extensions/XRes.h>

typedef int BOOL;
typedef BOOL (*WNDENUMPROC)(intptr_t hWnd, intptr_t lParam);

#define GWL_HWNDPARENT (-8)
#define WM_CLOSE 0x10
#define SW_SHOW 5
#define SW_RESTORE 9

static __thread Display *display;
static XErrorHandler previousHandler;

/* A window may vanish between two calls: errors on this library's connections are ignored,
   those of the program's own connections go to its handler. */
static int IgnoreOwnErrors(Display *d, XErrorEvent *e)
{
    if (d == display || previousHandler == NULL)
        return 0;
    return previousHandler(d, e);
}

static Display *Connection(void)
{
    if (display == NULL) {
        display = XOpenDisplay(NULL);
        XErrorHandler old = XSetErrorHandler(IgnoreOwnErrors);
        if (old != IgnoreOwnErrors)
            previousHandler = old;
    }
    return display;
}

static BOOL EnumBelow(Display *d, Window parent, WNDENUMPROC callback, intptr_t lParam, int recurse)
{
    Window root, up, *children = NULL;
    unsigned int count, i;
    BOOL go = 1;
    if (!XQueryTree(d, parent, &root, &up, &children, &count))
        return 0;
    for (i = 0; i < count && go; i++) {
        go = callback((intptr_t)children[i], lParam);
        if (go && recurse)
            go = EnumBelow(d, children[i], callback, lParam, 1);
    }
    if (children)
        XFree(children);
    return go;
}

BOOL EnumWindows(WNDENUMPROC callback, intptr_t lParam)
{
    Display *d = Connection();
    return d && EnumBelow(d, DefaultRootWindow(d), callback, lParam, 0);
}

BOOL EnumChildWindows(intptr_t hWndParent, WNDENUMPROC callback, intptr_t lParam)
{
    Display *d = Connection();
    return d && EnumBelow(d, (Window)hWndParent, callback, lParam, 1);
}

intptr_t GetWindowLong(intptr_t hWnd, int nIndex)
{
    Display *d = Connection();
    Window owner = 0;
    if (d && nIndex == GWL_HWNDPARENT && !XGetTransientForHint(d, (Window)hWnd, &owner))
        owner = 0;
    return (intptr_t)owner;
}

int GetWindowThreadProcessId(intptr_t hWnd, int *lpdwProcessId)
{
    Display *d = Connection();
    XResClientIdSpec spec = { (XID)hWnd, XRES_CLIENT_ID_PID_MASK };
    XResClientIdValue *values = NULL;
    long count = 0, i;
    int pid = 0;
    if (d && XResQueryClientIds(d, 1, &spec, &count, &values) == Success) {
        for (i = 0; i < count && pid <= 0; i++)
            pid = XResGetClientPid(&values[i]);
        XResClientIdsDestroy(count, values);
    }
    if (pid < 0)
        pid = 0;
    if (lpdwProcessId)
        *lpdwProcessId = pid;
    return pid;
}

/* The window's name in UTF-8: _NET_WM_NAME, else WM_NAME. The caller frees it. */
static char *WindowName(Display *d, Window w)
{
    Atom type;
    int format;
    unsigned long count, after;
    unsigned char *data = NULL;
    XTextProperty text;
    char **list = NULL;
    int n = 0;
    char *name = NULL;

    if (XGetWindowProperty(d, w, XInternAtom(d, "_NET_WM_NAME", False), 0, 4096, False,
                           XInternAtom(d, "UTF8_STRING", False), &type, &format, &count, &after,
                           &data) == Success && data != NULL && count > 0)
        name = strdup((char *)data);
    if (data)
        XFree(data);
    if (name == NULL && XGetWMName(d, w, &text) && text.value != NULL) {
        if (Xutf8TextPropertyToTextList(d, &text, &list, &n) >= Success && n > 0 && list[0])
            name = strdup(list[0]);
        if (list)
            XFreeStringList(list);
        XFree(text.value);
    }
    return name;
}

/* Copies at most max - 1 bytes, not splitting a UTF-8 character, and returns the count. */
static int CopyOut(const char *text, char *buffer, int max)
{
    int len = text ? (int)strlen(text) : 0;
    if (buffer == NULL || max <= 0)
        return 0;
    if (len > max - 1) {
        len = max - 1;
        while (len > 0 && ((unsigned char)text[len] & 0xC0) == 0x80)
            len--;
    }
    if (len > 0)
        memcpy(buffer, text, len);
    buffer[len] = '\0';
    return len;
}

int GetWindowTextLength(intptr_t hWnd)
{
    Display *d = Connection();
    char *name = d ? WindowName(d, (Window)hWnd) : NULL;
    int len = name ? (int)strlen(name) : 0;
    free(name);
    return len;
}

int GetWindowText(intptr_t hWnd, char *lpString, int nMaxCount)
{
    Display *d = Connection();
    char *name = d ? WindowName(d, (Window)hWnd) : NULL;
    int len = CopyOut(name, lpString, nMaxCount);
    free(name);
    return len;
}

int GetClassName(intptr_t hWnd, char *lpClassName, int nMaxCount)
{
    Display *d = Connection();
    XClassHint hint = { NULL, NULL };
    int len;
    if (d == NULL || !XGetClassHint(d, (Window)hWnd, &hint))
        return CopyOut(NULL, lpClassName, nMaxCount);
    len = CopyOut(hint.res_class, lpClassName, nMaxCount);
    if (hint.res_name)
        XFree(hint.res_name);
    if (hint.res_class)
        XFree(hint.res_class);
    return len;
}

/* WM_CLOSE goes as X11's WM_DELETE_WINDOW request, as a close button sends it; X11 has no way
   to deliver any other message. */
BOOL PostMessage(intptr_t hWnd, unsigned int Msg, intptr_t wParam, intptr_t lParam)
{
    Display *d = Connection();
    XEvent event;
    (void)wParam;
    (void)lParam;
    if (d == NULL || Msg != WM_CLOSE)
        return 0;
    memset(&event, 0, sizeof event);
    event.xclient.type = ClientMessage;
    event.xclient.window = (Window)hWnd;
    event.xclient.message_type = XInternAtom(d, "WM_PROTOCOLS", False);
    event.xclient.format = 32;
    event.xclient.data.l[0] = (long)XInternAtom(d, "WM_DELETE_WINDOW", False);
    event.xclient.data.l[1] = CurrentTime;
    if (!XSendEvent(d, (Window)hWnd, False, NoEventMask, &event))
        return 0;
    XSync(d, False);
    return 1;
}

BOOL SendMessage(intptr_t hWnd, unsigned int Msg, intptr_t wParam, intptr_t lParam)
{
    return PostMessage(hWnd, Msg, wParam, lParam);
}

BOOL IsWindowVisible(intptr_t hWnd)
{
    Display *d = Connection();
    XWindowAttributes attributes;
    return d && XGetWindowAttributes(d, (Window)hWnd, &attributes) && attributes.map_state == IsViewable;
}

BOOL IsIconic(intptr_t hWnd)
{
    Display *d = Connection();
    Atom wmState, type;
    int format;
    unsigned long count, after;
    unsigned char *data = NULL;
    BOOL iconic = 0;
    if (d == NULL)
        return 0;
    wmState = XInternAtom(d, "WM_STATE", False);
    if (XGetWindowProperty(d, (Window)hWnd, wmState, 0, 2, False, wmState, &type, &format, &count,
                           &after, &data) == Success && data != NULL && count > 0)
        iconic = ((long *)data)[0] == IconicState;
    if (data)
        XFree(data);
    return iconic;
}

BOOL ShowWindowAsync(intptr_t hWnd, int nCmdShow)
{
    Display *d = Connection();
    if (d == NULL || (nCmdShow != SW_RESTORE && nCmdShow != SW_SHOW))
        return 0;
    XMapRaised(d, (Window)hWnd);
    XSync(d, False);
    return 1;
}

BOOL SetForegroundWindow(intptr_t hWnd)
{
    Display *d = Connection();
    if (d == NULL)
        return 0;
    XRaiseWindow(d, (Window)hWnd);
    XSetInputFocus(d, (Window)hWnd, RevertToParent, CurrentTime);
    XSync(d, False);
    return 1;
}
