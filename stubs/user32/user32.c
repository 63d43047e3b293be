/* Stand-in for Windows' user32, part of the Visual Studio stand-in: the few window calls that the
   add-in's options page makes, answered with the page area of the stand-in's options dialog. */
#include <stdint.h>
#include <string.h>

typedef struct { int32_t left, top, right, bottom; } RECT;

#define DIALOG ((intptr_t)1)
#define PAGE ((intptr_t)2)

static int32_t page_width, page_height;

/* Called by the stand-in when its options dialog is up, with the size of the page area. */
void SetPageArea(int32_t width, int32_t height) { page_width = width; page_height = height; }

intptr_t GetForegroundWindow(void) { return page_width > 0 ? DIALOG : 0; }

/* The options dialog holds one child dialog ("#32770"): the page area. */
intptr_t FindWindowEx(intptr_t parent, intptr_t after, const char *cls, const char *name)
{
    return parent == DIALOG && after == 0 && cls && strcmp(cls, "#32770") == 0 ? PAGE : 0;
}

int32_t GetClientRect(intptr_t window, RECT *rect)
{
    if (window != PAGE) return 0;
    rect->left = rect->top = 0;
    rect->right = page_width;
    rect->bottom = page_height;
    return 1;
}
