/* Stand-in for the Windows user32 library, built as libuser32.so for API's Declares. This
 * machine has no windows, so no dialog is ever found and no window has text. */
#include <stddef.h>

int FindWindowA(const char *className, const char *caption) { return 0; }

void *GetDlgItem(int hDlg, int id) { return NULL; }

int GetWindowTextLengthA(void *hwnd) { return 0; }

int GetWindowTextA(void *hwnd, char *text, int count)
{
    if (count > 0)
        text[0] = '\0';
    return 0;
}
