/*
 * Stand-in for the few user32 calls that 003's TextHighlighter makes (see the README's section
 * "Stand-ins in `stubs/`").
 * Mono maps "user32" and "user32.dll" to this library through SyntaxParsingSamples.exe.config.
 * It renders nothing: it only keeps the state the callers read back.
 *
 * SendMessage:  EM_SETEVENTMASK stores a window's event mask, EM_GETEVENTMASK answers it
 *               (non-zero until set, as on Windows); every other message returns 0.
 * GetScrollPos/SetScrollPos: keep one position per window and bar.
 * PostMessageA: accepts the message and drops it.
 *
 * Windows are keyed by the low 32 bits of their handle, because GetScrollPos is declared
 * with an int handle while the other calls pass an IntPtr.
 */
#include <stdint.h>
#include <stdlib.h>
#include <pthread.h>

#define WM_USER          0x0400
#define EM_GETEVENTMASK  (WM_USER + 59)
#define EM_SETEVENTMASK  (WM_USER + 69)

/* ENM_CHANGE | ENM_SELCHANGE: what a RichTextBox asks for by default. */
#define DEFAULT_EVENT_MASK 0x00080001

typedef struct window_state {
    uint32_t hwnd;
    intptr_t event_mask;
    int scroll_pos[2];
    struct window_state *next;
} window_state;

static window_state *windows = NULL;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* Returns the state of a window, created on first use. Call with the lock held. */
static window_state *find_window(intptr_t hwnd)
{
    uint32_t key = (uint32_t)hwnd;
    window_state *w;

    for (w = windows; w != NULL; w = w->next)
        if (w->hwnd == key)
            return w;

    w = calloc(1, sizeof(window_state));
    if (w == NULL)
        return NULL;
    w->hwnd = key;
    w->event_mask = DEFAULT_EVENT_MASK;
    w->next = windows;
    windows = w;
    return w;
}

intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    intptr_t result = 0;
    window_state *w;

    (void)wparam;
    if (msg != EM_GETEVENTMASK && msg != EM_SETEVENTMASK)
        return 0;

    pthread_mutex_lock(&lock);
    w = find_window(hwnd);
    if (w != NULL) {
        result = w->event_mask;
        if (msg == EM_SETEVENTMASK)
            w->event_mask = lparam;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

int GetScrollPos(intptr_t hwnd, int bar)
{
    int pos = 0;
    window_state *w;

    if (bar < 0 || bar > 1)
        return 0;

    pthread_mutex_lock(&lock);
    w = find_window(hwnd);
    if (w != NULL)
        pos = w->scroll_pos[bar];
    pthread_mutex_unlock(&lock);
    return pos;
}

int SetScrollPos(intptr_t hwnd, int bar, int pos, int redraw)
{
    int previous = 0;
    window_state *w;

    (void)redraw;
    if (bar < 0 || bar > 1)
        return 0;

    pthread_mutex_lock(&lock);
    w = find_window(hwnd);
    if (w != NULL) {
        previous = w->scroll_pos[bar];
        w->scroll_pos[bar] = pos;
    }
    pthread_mutex_unlock(&lock);
    return previous;
}

int PostMessageA(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    (void)hwnd; (void)msg; (void)wparam; (void)lparam;
    return 1;
}
