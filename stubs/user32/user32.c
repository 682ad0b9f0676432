/* Stand-in for Windows' user32.dll, which is not to be had here. Mono looks up "user32" as
 * libuser32.so on LD_LIBRARY_PATH. The clipboard listener calls succeed; the input calls
 * print one line each on standard error instead of moving the pointer or pressing keys. */
#include <stdio.h>

int AddClipboardFormatListener(void *hwnd) { return 1; }
int RemoveClipboardFormatListener(void *hwnd) { return 1; }

int SetCursorPos(int x, int y)
{
    fprintf(stderr, "user32: SetCursorPos %d %d\n", x, y);
    return 1;
}

void mouse_event(int flags, int dx, int dy, int data, void *extra)
{
    fprintf(stderr, "user32: mouse_event 0x%x\n", flags);
}

void keybd_event(unsigned char vk, unsigned char scan, int flags, void *extra)
{
    fprintf(stderr, "user32: keybd_event %d 0x%x\n", vk, flags);
}
