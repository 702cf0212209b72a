/* Stand-in for the Windows user interface library (user32.dll) the add-in calls: Mono loads
 * libuser32.so for it. It keeps the little state the calls need: the host's windows (registered
 * by the stand-in VBA editor through stub_register_window), each window's procedure, the
 * foreground and focus windows, the cursor and the caret. SendMessage runs a window's procedure,
 * so a subclass procedure set with SetWindowLongPtr sees the messages first, as on Windows.
 * Calls with nothing to do here return what Windows returns on success. */
#include <stdint.h>
#include <string.h>
#include <unistd.h>

typedef intptr_t (*wndproc)(intptr_t, int32_t, intptr_t, intptr_t);
typedef int32_t (*enumproc)(intptr_t, intptr_t);

typedef struct { int32_t x, y; } POINT;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct {
    int32_t size, flags;
    intptr_t active, focus, capture, menu_owner, move_size, caret;
    RECT caret_rect;
} GUITHREADINFO;

#define MAX_WINDOWS 256
typedef struct {
    intptr_t hwnd, parent;
    char cls[128], title[256];
    RECT rect;
    wndproc proc;
    int visible;
} window;

static window windows[MAX_WINDOWS];
static int window_count;
static intptr_t foreground, focus, caret_window;
static POINT cursor;
static RECT caret;

static window *find(intptr_t hwnd)
{
    for (int i = 0; i < window_count; i++)
        if (windows[i].hwnd == hwnd) return &windows[i];
    return 0;
}

/* ---- the host's side ---- */

void stub_register_window(intptr_t hwnd, intptr_t parent, const char *cls, const char *title, int32_t x, int32_t y, int32_t w, int32_t h)
{
    window *win = find(hwnd);
    if (!win) {
        if (window_count == MAX_WINDOWS) return;
        win = &windows[window_count++];
        memset(win, 0, sizeof *win);
        win->hwnd = hwnd;
    }
    win->parent = parent;
    strncpy(win->cls, cls ? cls : "", sizeof win->cls - 1);
    strncpy(win->title, title ? title : "", sizeof win->title - 1);
    win->rect.left = x; win->rect.top = y; win->rect.right = x + w; win->rect.bottom = y + h;
    win->visible = 1;
}

void stub_set_foreground(intptr_t hwnd) { foreground = hwnd; focus = hwnd; }
void stub_set_focus(intptr_t hwnd) { focus = hwnd; }
void stub_set_cursor(int32_t x, int32_t y) { cursor.x = x; cursor.y = y; }
void stub_set_caret(intptr_t hwnd, int32_t x, int32_t y, int32_t height)
{
    caret_window = hwnd;
    caret.left = x; caret.top = y; caret.right = x + 1; caret.bottom = y + height;
}

/* ---- windows and messages ---- */

static intptr_t set_long(intptr_t hwnd, int32_t index, intptr_t value)
{
    window *win = find(hwnd);
    if (!win || index != -4) return 0;
    intptr_t old = (intptr_t)win->proc;
    win->proc = (wndproc)value;
    return old;
}
intptr_t SetWindowLongPtr(intptr_t h, int32_t i, intptr_t v) { return set_long(h, i, v); }
intptr_t SetWindowLongPtrW(intptr_t h, int32_t i, intptr_t v) { return set_long(h, i, v); }
intptr_t SetWindowLongPtrA(intptr_t h, int32_t i, intptr_t v) { return set_long(h, i, v); }
intptr_t SetWindowLong(intptr_t h, int32_t i, intptr_t v) { return set_long(h, i, v); }

intptr_t CallWindowProc(intptr_t previous, intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l)
{
    return previous ? ((wndproc)previous)(hwnd, msg, w, l) : 0;
}
intptr_t CallWindowProcW(intptr_t p, intptr_t h, int32_t m, intptr_t w, intptr_t l) { return CallWindowProc(p, h, m, w, l); }

intptr_t SendMessage(intptr_t hwnd, int32_t msg, intptr_t w, intptr_t l)
{
    window *win = find(hwnd);
    return win && win->proc ? win->proc(hwnd, msg, w, l) : 0;
}
intptr_t SendMessageW(intptr_t h, int32_t m, intptr_t w, intptr_t l) { return SendMessage(h, m, w, l); }
intptr_t SendMessageA(intptr_t h, int32_t m, intptr_t w, intptr_t l) { return SendMessage(h, m, w, l); }
int32_t PostMessage(intptr_t h, int32_t m, intptr_t w, intptr_t l) { SendMessage(h, m, w, l); return 1; }
intptr_t stub_send_message(intptr_t h, int32_t m, intptr_t w, intptr_t l) { return SendMessage(h, m, w, l); }

static int same_utf16(const uint16_t *a, const char *b)
{
    if (!a) return 1;
    if (!a[0]) return 1;
    while (*a && *b) { if (*a++ != (unsigned char)*b++) return 0; }
    return *a == 0 && *b == 0;
}
static int same_utf8(const char *a, const char *b) { return !a || !a[0] || strcmp(a, b) == 0; }

static intptr_t find_child(intptr_t parent, intptr_t after, const void *cls, const void *title, int wide)
{
    int started = after == 0;
    for (int i = 0; i < window_count; i++) {
        window *win = &windows[i];
        if (!started) { started = win->hwnd == after; continue; }
        if (win->parent != parent) continue;
        if (wide ? same_utf16(cls, win->cls) && same_utf16(title, win->title)
                 : same_utf8(cls, win->cls) && same_utf8(title, win->title))
            return win->hwnd;
    }
    return 0;
}
intptr_t FindWindowExW(intptr_t p, intptr_t a, const uint16_t *c, const uint16_t *t) { return find_child(p, a, c, t, 1); }
intptr_t FindWindowEx(intptr_t p, intptr_t a, const char *c, const char *t) { return find_child(p, a, c, t, 0); }
intptr_t FindWindowExA(intptr_t p, intptr_t a, const char *c, const char *t) { return find_child(p, a, c, t, 0); }
intptr_t FindWindow(const char *c, const char *t) { return find_child(0, 0, c, t, 0); }
intptr_t FindWindowA(const char *c, const char *t) { return find_child(0, 0, c, t, 0); }

int32_t EnumChildWindows(intptr_t parent, enumproc callback, intptr_t lparam)
{
    for (int i = 0; i < window_count; i++)
        if (windows[i].parent == parent && !callback(windows[i].hwnd, lparam)) break;
    return 1;
}

intptr_t GetParent(intptr_t hwnd) { window *w = find(hwnd); return w ? w->parent : 0; }
intptr_t SetParent(intptr_t hwnd, intptr_t parent) { window *w = find(hwnd); intptr_t old = w ? w->parent : 0; if (w) w->parent = parent; return old; }
intptr_t GetWindow(intptr_t hwnd, int32_t cmd) { return 0; }

int32_t GetClassName(intptr_t hwnd, char *buffer, int32_t size)
{
    window *w = find(hwnd);
    if (!w || size <= 0) return 0;
    strncpy(buffer, w->cls, size - 1);
    buffer[size - 1] = 0;
    return (int32_t)strlen(buffer);
}
int32_t GetClassNameA(intptr_t h, char *b, int32_t s) { return GetClassName(h, b, s); }
int32_t GetClassNameW(intptr_t hwnd, uint16_t *buffer, int32_t size)
{
    window *w = find(hwnd);
    int32_t n = 0;
    if (!w || size <= 0) return 0;
    while (w->cls[n] && n < size - 1) { buffer[n] = (unsigned char)w->cls[n]; n++; }
    buffer[n] = 0;
    return n;
}

int32_t GetWindowRect(intptr_t hwnd, RECT *rect) { window *w = find(hwnd); if (!w) return 0; *rect = w->rect; return 1; }
int32_t GetClientRect(intptr_t hwnd, RECT *rect)
{
    window *w = find(hwnd);
    if (!w) return 0;
    rect->left = rect->top = 0;
    rect->right = w->rect.right - w->rect.left;
    rect->bottom = w->rect.bottom - w->rect.top;
    return 1;
}
int32_t ClientToScreen(intptr_t hwnd, POINT *point)
{
    window *w = find(hwnd);
    if (w) { point->x += w->rect.left; point->y += w->rect.top; }
    return 1;
}

int32_t MoveWindow(intptr_t hwnd, int32_t x, int32_t y, int32_t width, int32_t height, int32_t repaint)
{
    window *w = find(hwnd);
    if (w) { w->rect.left = x; w->rect.top = y; w->rect.right = x + width; w->rect.bottom = y + height; }
    return 1;
}
int32_t ShowWindow(intptr_t hwnd, int32_t command) { window *w = find(hwnd); int32_t was = w && w->visible; if (w) w->visible = command != 0; return was; }
int32_t IsWindowVisible(intptr_t hwnd) { window *w = find(hwnd); return w && w->visible; }
int32_t SetWindowPos(intptr_t h, intptr_t after, int32_t x, int32_t y, int32_t cx, int32_t cy, uint32_t flags) { return 1; }
int32_t UpdateWindow(intptr_t hwnd) { return 1; }
int32_t RedrawWindow(intptr_t hwnd, intptr_t rect, intptr_t region, uint32_t flags) { return 1; }
int32_t SetWindowText(intptr_t hwnd, const char *text) { window *w = find(hwnd); if (w) strncpy(w->title, text ? text : "", sizeof w->title - 1); return 1; }
int32_t SetWindowTextA(intptr_t h, const char *t) { return SetWindowText(h, t); }

/* ---- focus, cursor, caret ---- */

intptr_t GetForegroundWindow(void) { return foreground; }
intptr_t GetActiveWindow(void) { return foreground; }
intptr_t GetFocus(void) { return focus; }
int32_t SetForegroundWindow(intptr_t hwnd) { foreground = hwnd; return 1; }
intptr_t SetActiveWindow(intptr_t hwnd) { intptr_t old = foreground; foreground = hwnd; return old; }
intptr_t SetFocus(intptr_t hwnd) { intptr_t old = focus; focus = hwnd; return old; }
uint32_t GetWindowThreadProcessId(intptr_t hwnd, uint32_t *pid) { if (pid) *pid = (uint32_t)getpid(); return 1; }

int32_t GetCursorPos(POINT *point) { *point = cursor; return 1; }
int32_t SetCursorPos(int32_t x, int32_t y) { cursor.x = x; cursor.y = y; return 1; }
int32_t GetCaretPos(POINT *point) { point->x = caret.left; point->y = caret.top; return 1; }
int32_t GetGUIThreadInfo(uint32_t thread, GUITHREADINFO *info)
{
    info->active = foreground;
    info->focus = caret_window ? caret_window : focus;
    info->caret = caret_window;
    info->caret_rect = caret;
    return 1;
}
int32_t GetComboBoxInfo(intptr_t hwnd, void *info) { return 0; }

/* ---- input, clipboard and hooks: nothing to pass on here ---- */

void keybd_event(uint8_t key, uint8_t scan, int32_t flags, intptr_t extra) { }
int32_t OpenClipboard(intptr_t owner) { return 1; }
int32_t CloseClipboard(void) { return 1; }
int32_t EmptyClipboard(void) { return 1; }
int32_t IsClipboardFormatAvailable(uint32_t format) { return 0; }
intptr_t GetClipboardData(uint32_t format) { return 0; }
intptr_t SetClipboardData(uint32_t format, intptr_t data) { return data; }
intptr_t SetWindowsHookEx(int32_t id, intptr_t proc, intptr_t module, uint32_t thread) { return id; }
intptr_t SetWindowsHookExW(int32_t id, intptr_t proc, intptr_t module, uint32_t thread) { return id; }
intptr_t CallNextHookEx(intptr_t hook, int32_t code, intptr_t w, intptr_t l) { return 0; }
int32_t UnhookWindowsHookEx(intptr_t hook) { return 1; }
intptr_t DialogBoxParamA(intptr_t instance, intptr_t name, intptr_t parent, intptr_t proc, intptr_t param) { return -1; }
