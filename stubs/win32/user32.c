/* Stand-in for the user32 calls of ChatRoom (GetSystemMenu, AppendMenuA, RemoveMenu,
 * FlashWindowEx, SendMessage), which this machine doesn't have. It keeps state per window, so
 * that what one call sets another reads back: system menu items, the flash state, the scroll
 * position and event mask of a text box. */
#include <stdint.h>
#include <string.h>

#define MAX_WINDOWS 256
#define MAX_ITEMS 64
#define MENU_BASE 0x1000
#define MF_BYPOSITION 0x400
#define EM_GETEVENTMASK (0x400 + 59)
#define EM_SETEVENTMASK (0x400 + 69)
#define EM_GETSCROLLPOS (0x400 + 221)
#define EM_SETSCROLLPOS (0x400 + 222)

typedef struct { int x, y; } POINT;
typedef struct { int cbSize; intptr_t hwnd; int dwFlags; int uCount; int dwTimeout; } FLASHWINFO;

static struct window
{
    intptr_t hwnd;
    int menuItems[MAX_ITEMS], menuCount;
    int flashFlags, flashCount;
    intptr_t eventMask;
    POINT scroll;
} windows[MAX_WINDOWS];
static int windowCount;

/* The state of a window, made on first use; NULL when the table is full. */
static struct window *find(intptr_t hwnd)
{
    for (int i = 0; i < windowCount; i++)
        if (windows[i].hwnd == hwnd)
            return &windows[i];
    if (windowCount == MAX_WINDOWS)
        return NULL;
    windows[windowCount].hwnd = hwnd;
    return &windows[windowCount++];
}

/* A window's system menu handle is MENU_BASE plus its place in the table. */
static struct window *menu(int hMenu)
{
    int i = hMenu - MENU_BASE;
    return i >= 0 && i < windowCount ? &windows[i] : NULL;
}

int GetSystemMenu(int hwnd, int revert)
{
    struct window *w = find(hwnd);
    if (w == NULL)
        return 0;
    if (revert)
    {
        w->menuCount = 0;
        return 0;
    }
    return MENU_BASE + (int)(w - windows);
}

int64_t AppendMenuA(int hMenu, int flags, int id, const char *text)
{
    struct window *w = menu(hMenu);
    if (w == NULL || w->menuCount == MAX_ITEMS)
        return 0;
    w->menuItems[w->menuCount++] = id;
    return 1;
}

/* Removes the item at a position with MF_BYPOSITION, else the item with that command id. */
int64_t RemoveMenu(int hMenu, int position, int flags)
{
    struct window *w = menu(hMenu);
    if (w == NULL)
        return 0;
    int i = 0;
    if (flags & MF_BYPOSITION)
        i = position;
    else
        while (i < w->menuCount && w->menuItems[i] != position)
            i++;
    if (i < 0 || i >= w->menuCount)
        return 0;
    memmove(&w->menuItems[i], &w->menuItems[i + 1], (w->menuCount - i - 1) * sizeof(int));
    w->menuCount--;
    return 1;
}

/* Refuses a structure of the wrong size. Returns the state before the call: 0 when the window
 * was not flashing, else the count of flashes it was given (at least 1). */
int FlashWindowEx(FLASHWINFO *info)
{
    struct window *w;
    if (info == NULL || info->cbSize != sizeof(FLASHWINFO) || (w = find(info->hwnd)) == NULL)
        return 0;
    int before = w->flashFlags == 0 ? 0 : w->flashCount != 0 ? w->flashCount : 1;
    w->flashFlags = info->dwFlags;
    w->flashCount = info->uCount;
    return before;
}

intptr_t SendMessageA(intptr_t hwnd, int msg, int wParam, intptr_t lParam)
{
    struct window *w = find(hwnd);
    intptr_t previous;
    if (w == NULL)
        return 0;
    switch (msg)
    {
    case EM_GETSCROLLPOS:
        *(POINT *)lParam = w->scroll;
        return 1;
    case EM_SETSCROLLPOS:
        w->scroll = *(POINT *)lParam;
        return 1;
    case EM_GETEVENTMASK:
        return w->eventMask;
    case EM_SETEVENTMASK:
        previous = w->eventMask;
        w->eventMask = lParam;
        return previous;
    default:
        /* WM_SETREDRAW, WM_VSCROLL and the rest change nothing kept here. */
        return 0;
    }
}
