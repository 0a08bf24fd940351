/* Stand-in for Windows' user32.dll, which can't be had here. GetAsyncKeyState reads the
   X server's keyboard; the program asks only for Escape (VK 27), the one key mapped here.
   Built as libuser32.so beside the exe, where Mono finds it for "user32". */
#include <X11/Xlib.h>
#include <X11/keysym.h>

int GetAsyncKeyState(int vKey)
{
    static Display *display;
    char keys[32];
    KeyCode code;

    if (vKey != 27 || (!display && !(display = XOpenDisplay(NULL))))
        return 0;
    code = XKeysymToKeycode(display, XK_Escape);
    XQueryKeymap(display, keys);
    return (keys[code / 8] >> (code % 8)) & 1 ? 0x8000 : 0;
}
