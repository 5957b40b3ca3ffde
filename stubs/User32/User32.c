/*
 * Stand-in for user32's GetAsyncKeyState (Windows user32.dll), for running ZALRIZA under Mono.
 *
 * src/常用未封装函数.vb declares
 *     Declare Function GetAsyncKeyState Lib "User32" (ByVal vKey As Integer) As Short
 * (VB Integer = 32-bit, Short = 16-bit), and CheckESC polls (GetAsyncKeyState(Keys.Escape) And &H8000) = &H8000.
 * src/ZALRIZA.dll.config maps "User32" to this library (libUser32.so) with a Mono dllmap.
 *
 * For VK_ESCAPE, the only key the plug-in asks about, it reports whether Escape is down now on the
 * X keyboard: 0x8000 when down, 0 otherwise, and 0 always when no display can be opened.
 * The display is opened once; calls are serialised with a mutex (CheckESC polls on its own thread).
 */
#include <stdint.h>
#include <stdlib.h>
#include <pthread.h>
#include <X11/Xlib.h>
#include <X11/keysym.h>

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Display *display;
static int tried_open;

int16_t GetAsyncKeyState(int32_t vKey)
{
    int16_t result = 0;
    if (vKey != 0x1B)
        return 0;
    pthread_mutex_lock(&lock);
    if (!tried_open) {
        tried_open = 1;
        if (getenv("DISPLAY") != NULL)
            display = XOpenDisplay(NULL);
    }
    if (display != NULL) {
        char keys[32];
        KeyCode kc = XKeysymToKeycode(display, XK_Escape);
        XQueryKeymap(display, keys);
        if (kc != 0 && (keys[kc / 8] & (1 << (kc % 8))))
            result = (int16_t)0x8000;
    }
    pthread_mutex_unlock(&lock);
    return result;
}
