/* Stand-in for the Windows DLLs the add-in calls (user32.dll, shell32.dll, kernel32.dll), loaded
 * by Mono through the dllmap in "AutoCAD DuoTab.dll.config". Plain answers where Windows would
 * draw or move windows; real ones where a job depends on them: keyboard hooks are kept and called
 * by the host for each key (CallKeyboardHooks), clipboard listeners are kept and handed to the
 * host (ClipboardListeners), which sends them WM_CLIPBOARDUPDATE when XFixes tells of a set of the
 * clipboard (ClipboardSets); SetParent is handed to the host (SetParentHook), which makes a form
 * of its own a child control of its new parent. Icons and window DCs are blank GDI+ images of
 * Mono's libgdiplus, so System.Drawing can use the handles. */
#include <dlfcn.h>
#include <stdint.h>
#include <string.h>
#include <unistd.h>
#include <sys/mman.h>
#include <sys/syscall.h>

typedef int (*HookProc)(int code, int wParam, int lParam);
typedef intptr_t (*WndProc)(intptr_t hwnd, int msg, intptr_t wParam, intptr_t lParam);

#define MAX_SLOTS 64
static HookProc hooks[MAX_SLOTS];
static intptr_t listeners[MAX_SLOTS];
static intptr_t parents[MAX_SLOTS][2];

/* ---- kernel32 ---- */
int GetCurrentThreadId(void) { return (int)syscall(SYS_gettid); }

/* ---- keyboard hooks ---- */
int SetWindowsHookExA(int idHook, HookProc fn, int hmod, int threadId) {
    for (int i = 0; i < MAX_SLOTS; i++)
        if (!hooks[i]) { hooks[i] = fn; return i + 1; }
    return 0;
}
int UnhookWindowsHookEx(int h) {
    if (h < 1 || h > MAX_SLOTS || !hooks[h - 1]) return 0;
    hooks[h - 1] = 0;
    return 1;
}
/* The next hook in this process is the host itself, which lets the key through. */
int CallNextHookEx(int h, int code, int wParam, int lParam) { return 0; }
/* Called by the host for each key: HC_ACTION, the virtual key and the keystroke flags. A hook
 * that answers non-zero swallows the key. */
int CallKeyboardHooks(int vk, int flags) {
    for (int i = 0; i < MAX_SLOTS; i++)
        if (hooks[i]) { int r = hooks[i](0, vk, flags); if (r) return r; }
    return 0;
}

/* ---- clipboard ---- */
int AddClipboardFormatListener(intptr_t hwnd) {
    for (int i = 0; i < MAX_SLOTS; i++) if (listeners[i] == hwnd) return 1;
    for (int i = 0; i < MAX_SLOTS; i++) if (!listeners[i]) { listeners[i] = hwnd; return 1; }
    return 0;
}
int RemoveClipboardFormatListener(intptr_t hwnd) {
    for (int i = 0; i < MAX_SLOTS; i++) if (listeners[i] == hwnd) { listeners[i] = 0; return 1; }
    return 0;
}
int ClipboardListeners(intptr_t *out, int max) {
    int n = 0;
    for (int i = 0; i < MAX_SLOTS && n < max; i++) if (listeners[i]) out[n++] = listeners[i];
    return n;
}
/* Every set of the CLIPBOARD selection, by this process or another X client: XFixes tells a
 * connection of its own. Answers how many sets came since the last call; the host polls it and
 * then sends WM_CLIPBOARDUPDATE. */
static void *xlib(const char *lib, const char *name) {
    void *h = dlopen(lib, RTLD_NOW);
    return h ? dlsym(h, name) : 0;
}
int ClipboardSets(void) {
    static void *dpy;
    static int base = -1;
    long ev[24];
    int n = 0;
    int (*pending)(void *) = xlib("libX11.so.6", "XPending");
    int (*next)(void *, long *) = xlib("libX11.so.6", "XNextEvent");
    if (!dpy) {
        void *(*open)(const char *) = xlib("libX11.so.6", "XOpenDisplay");
        unsigned long (*atom)(void *, const char *, int) = xlib("libX11.so.6", "XInternAtom");
        unsigned long (*root)(void *) = xlib("libX11.so.6", "XDefaultRootWindow");
        int (*query)(void *, int *, int *) = xlib("libXfixes.so.3", "XFixesQueryExtension");
        int (*version)(void *, int *, int *) = xlib("libXfixes.so.3", "XFixesQueryVersion");
        void (*select)(void *, unsigned long, unsigned long, unsigned long) = xlib("libXfixes.so.3", "XFixesSelectSelectionInput");
        int err, major = 5, minor = 0;
        if (!open || !query || !(dpy = open(0))) return 0;
        if (!query(dpy, &base, &err)) return 0;
        version(dpy, &major, &minor);
        select(dpy, root(dpy), atom(dpy, "CLIPBOARD", 0), 1 /* XFixesSetSelectionOwnerNotifyMask */);
    }
    while (pending(dpy)) { next(dpy, ev); if ((int)ev[0] == base) n++; }
    return n;
}
/* The viewer chain has no other viewer here. */
intptr_t SetClipboardViewer(int hwnd) { return 0; }
int ChangeClipboardChain(intptr_t remove, intptr_t next) { return 1; }

/* ---- icons and DCs: blank libgdiplus images ---- */
static void *gdip(const char *name) {
    static void *lib;
    if (!lib) lib = dlopen("libgdiplus.so.0", RTLD_NOW);
    if (!lib) lib = dlopen("libgdiplus.so", RTLD_NOW);
    return lib ? dlsym(lib, name) : 0;
}
static void *blank_bitmap(int w, int h) {
    int (*create)(int, int, int, int, void *, void **) = gdip("GdipCreateBitmapFromScan0");
    void *bmp = 0;
    if (create) create(w, h, 0, 0x26200A /* 32bppARGB */, 0, &bmp);
    return bmp;
}
intptr_t ExtractIconExA(const char *file, int index, intptr_t large, intptr_t *small, int n) {
    int (*toIcon)(void *, void **) = gdip("GdipCreateHICONFromBitmap");
    int (*dispose)(void *) = gdip("GdipDisposeImage");
    void *bmp = blank_bitmap(16, 16), *icon = 0;
    if (!bmp || !toIcon) return 0;
    toIcon(bmp, &icon);
    dispose(bmp);
    if (small) *small = (intptr_t)icon;
    return icon ? 1 : 0;
}
intptr_t ExtractIconEx(const char *file, int index, intptr_t large, intptr_t *small, int n) {
    return ExtractIconExA(file, index, large, small, n);
}
intptr_t ExtractIcon(intptr_t inst, const char *file, int index) {
    intptr_t icon = 0;
    ExtractIconExA(file, index, 0, &icon, 1);
    return icon;
}
int DestroyIcon(intptr_t icon) {
    int (*dispose)(void *) = gdip("GdipDisposeImage");
    return icon && dispose && dispose((void *)icon) == 0;
}
/* An off-screen graphics: what is drawn on it is not shown. The add-in keeps the DC in a 32-bit
 * Integer, so the handle is a copy of the graphics object in the low 2 GB, which libgdiplus reads
 * (its type and image) to make a Graphics for the same bitmap. One DC serves every window. */
int GetWindowDC(int hwnd) {
    static void *low;
    if (!low) {
        int (*context)(void *, void **) = gdip("GdipGetImageGraphicsContext");
        void *g = 0, *bmp = blank_bitmap(1, 1);
        if (!bmp || !context || context(bmp, &g) != 0) return 0;
        low = mmap(0, 4096, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
        if (low == MAP_FAILED) { low = 0; return 0; }
        memcpy(low, g, 1024);
    }
    return (int)(intptr_t)low;
}
int ReleaseDC(int hwnd, int hdc) { return 1; }

/* ---- windows: plain answers ---- */
int SetForegroundWindow(intptr_t hwnd) { return 1; }
int GetClassLongA(int hwnd, int index) { return 0; }
int SetClassLongA(int hwnd, int index, int value) { return 0; }
/* Window procedures are not replaced here: the old one is 0 and CallWindowProc answers 0. */
intptr_t GetWindowLong(intptr_t hwnd, int index) { return 0; }
int SetWindowLong(intptr_t hwnd, int index, WndProc proc) { return 0; }
intptr_t GetWindowLongPtr(intptr_t hwnd, int index) { return 0; }
intptr_t SetWindowLongPtr(intptr_t hwnd, int index, WndProc proc) { return 0; }
intptr_t CallWindowProc(WndProc prev, intptr_t hwnd, int msg, intptr_t w, intptr_t l) {
    return prev ? prev(hwnd, msg, w, l) : 0;
}
typedef struct { int left, top, right, bottom; } RECT;
typedef struct { int x, y; } POINT;
int GetClientRect(intptr_t hwnd, RECT *r) { memset(r, 0, sizeof *r); return 1; }
int GetWindowRect(intptr_t hwnd, RECT *r) { memset(r, 0, sizeof *r); return 1; }
int ClientToScreen(intptr_t hwnd, POINT *p) { return 1; }
intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t w, intptr_t l) { return 0; }
int SetWindowPos(intptr_t hwnd, int after, int x, int y, int cx, int cy, int flags) { return 1; }
/* The host registers how it makes one of its windows a child of another, as Windows does; it
 * answers the child's handle, which may be new. */
static intptr_t (*reparent)(intptr_t child, intptr_t parent);
void SetParentHook(intptr_t (*fn)(intptr_t, intptr_t)) { reparent = fn; }
/* Parents are kept for GetParent; a window given no parent is dropped. */
intptr_t SetParent(intptr_t child, intptr_t parent) {
    int i = 0;
    if (reparent) child = reparent(child, parent);
    while (i < MAX_SLOTS && parents[i][0] != child) i++;
    if (i == MAX_SLOTS) for (i = 0; i < MAX_SLOTS && parents[i][0]; i++);
    if (i == MAX_SLOTS) return 0;
    intptr_t old = parents[i][0] == child ? parents[i][1] : 0;
    parents[i][0] = parent ? child : 0;
    parents[i][1] = parent;
    return old;
}
intptr_t GetParent(intptr_t hwnd) {
    for (int i = 0; i < MAX_SLOTS; i++) if (parents[i][0] == hwnd) return parents[i][1];
    return 0;
}
