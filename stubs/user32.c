/* Stand-in for user32.dll: the client's control window. WM_SETTEXT prints the handle and the text
   to standard output and reports the text as set. */
#include <stdio.h>
#include <stdint.h>

#define WM_SETTEXT 0x000C

intptr_t SendMessageA(intptr_t hwnd, unsigned int msg, intptr_t wParam, const char *lParam)
{
    (void)wParam;
    if (msg != WM_SETTEXT) return 0;
    printf("WM_SETTEXT %ld\n%s\n", (long)hwnd, lParam ? lParam : "");
    fflush(stdout);
    return 1;
}
