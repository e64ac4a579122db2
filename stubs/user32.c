/* Stand-in for the user32 message functions that Twain's scan loop calls. Under Mono there is no
   Windows message queue: GetMessageA waits a short moment and hands back an empty message. */
#include <stdint.h>
#include <string.h>
#include <unistd.h>

typedef struct { int32_t hwnd, message, wParam, lParam, time, x, y; } MSG;

int32_t GetMessageA(MSG *msg, int32_t hwnd, int32_t min, int32_t max)
{
    usleep(10000);
    memset(msg, 0, sizeof *msg);
    return 1;
}

int32_t TranslateMessage(MSG *msg) { return 0; }
int32_t DispatchMessageA(MSG *msg) { return 0; }
