/*
 * Stand-in for the Windows user32.dll, built as libuser32.so so that Mono's DllImport("user32.dll")
 * finds it through LD_LIBRARY_PATH. It holds only the functions ElleFen calls and does their work
 * on the X display named by DISPLAY: mouse_event and keybd_event through XTest, GetWindowRect
 * from the X window geometry. SetWindowDisplayAffinity always fails, as X has no such thing.
 */
#include <X11/Xlib.h>
#include <X11/keysym.h>
#include <X11/extensions/XTest.h>
#include <pthread.h>
#include <stdint.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

static Display *display;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Opens DISPLAY on first use; the caller holds the lock. */
static Display *get_display(void)
{
    if (!display)
        display = XOpenDisplay(NULL);
    return display;
}

/* Left and right button down and up flags, at the pointer's current position. */
void mouse_event(uint32_t flags, uint32_t dx, uint32_t dy, uint32_t data, uintptr_t extra)
{
    static const struct { uint32_t flag; unsigned int button; Bool press; } map[] = {
        { 0x02, 1, True }, { 0x04, 1, False }, { 0x08, 3, True }, { 0x10, 3, False } };
    pthread_mutex_lock(&lock);
    Display *d = get_display();
    if (d) {
        for (unsigned i = 0; i < sizeof map / sizeof map[0]; i++)
            if (flags & map[i].flag)
                XTestFakeButtonEvent(d, map[i].button, map[i].press, CurrentTime);
        XFlush(d);
    }
    pthread_mutex_unlock(&lock);
}

/* Windows virtual key to X keysym, for the keys the program sends; 0 when unknown. */
static KeySym vk_to_keysym(unsigned char vk)
{
    if (vk >= 'A' && vk <= 'Z') return XK_a + (vk - 'A');
    if (vk >= '0' && vk <= '9') return XK_0 + (vk - '0');
    switch (vk) {
    case 0x08: return XK_BackSpace;
    case 0x09: return XK_Tab;
    case 0x0D: return XK_Return;
    case 0x10: return XK_Shift_L;
    case 0x11: return XK_Control_L;
    case 0x12: return XK_Alt_L;
    case 0x1B: return XK_Escape;
    case 0x20: return XK_space;
    case 0x25: return XK_Left;
    case 0x26: return XK_Up;
    case 0x27: return XK_Right;
    case 0x28: return XK_Down;
    case 0x2E: return XK_Delete;
    }
    return 0;
}

/* Key down, or key up when KEYEVENTF_KEYUP (2) is set. Unknown keys are ignored. */
void keybd_event(unsigned char vk, unsigned char scan, uint32_t flags, uintptr_t extra)
{
    KeySym sym = vk_to_keysym(vk);
    if (!sym) return;
    pthread_mutex_lock(&lock);
    Display *d = get_display();
    if (d) {
        KeyCode code = XKeysymToKeycode(d, sym);
        if (code) {
            XTestFakeKeyEvent(d, code, (flags & 2) ? False : True, CurrentTime);
            XFlush(d);
        }
    }
    pthread_mutex_unlock(&lock);
}

static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

/* Screen rectangle of an X window (under Mono a Control.Handle is an X window id). A window that
   no longer exists gives 0 instead of the default X error handler ending the process. */
int GetWindowRect(uintptr_t hwnd, RECT *rect)
{
    XWindowAttributes attributes;
    Window child;
    int x, y, ok = 0;
    pthread_mutex_lock(&lock);
    Display *d = get_display();
    if (d) {
        XErrorHandler previous = XSetErrorHandler(ignore_error);
        if (XGetWindowAttributes(d, (Window)hwnd, &attributes) &&
            XTranslateCoordinates(d, (Window)hwnd, attributes.root, 0, 0, &x, &y, &child)) {
            rect->left = x;
            rect->top = y;
            rect->right = x + attributes.width;
            rect->bottom = y + attributes.height;
            ok = 1;
        }
        XSync(d, False);
        XSetErrorHandler(previous);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int SetWindowDisplayAffinity(uintptr_t hwnd, uint32_t affinity)
{
    return 0;
}
