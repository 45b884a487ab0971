/* Stand-in for coredll.dll, Windows CE's system library: the calls that Ser2Kyb makes, with keys
 * pressed on the X display through xdotool. Preloaded, it also answers the modem-line ioctls that
 * a pseudo-terminal refuses, so that Mono opens the socat pair standing for COM3. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/ioctl.h>

/* The stand-in device has one window, the form that takes the capture. */
void *GetCapture(void) { return (void *)1; }

static struct { void *hwnd; int index, value; } longs[16];

static int slot(void *hwnd, int index)
{
    int i;
    for (i = 0; i < 15 && longs[i].hwnd && (longs[i].hwnd != hwnd || longs[i].index != index); i++)
        ;
    longs[i].hwnd = hwnd;
    longs[i].index = index;
    return i;
}

int GetWindowLong(void *hwnd, int index) { return longs[slot(hwnd, index)].value; }

void SetWindowLong(void *hwnd, int index, int value) { longs[slot(hwnd, index)].value = value; }

/* Flag 2 is key-up. Virtual keys: 0x10 Shift, 186 ';', 187 '=', and '0'-'9', 'A'-'Z' as themselves. */
void keybd_event(unsigned char vk, unsigned char scan, int flags, int extra)
{
    char command[64], key[2] = { (char)tolower(vk), 0 };
    const char *keysym = vk == 0x10 ? "Shift_L" : vk == 186 ? "semicolon" : vk == 187 ? "equal" : key;
    if (keysym == key && !isalnum(vk))
        return;
    snprintf(command, sizeof command, "xdotool %s %s", flags & 2 ? "keyup" : "keydown", keysym);
    system(command);
}

int ioctl(int fd, unsigned long request, ...)
{
    static int (*real)(int, unsigned long, void *);
    static int lines;
    va_list args;
    int *arg, result;
    va_start(args, request);
    arg = va_arg(args, int *);
    va_end(args);
    if (!real)
        real = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
    result = real(fd, request, arg);
    if (result == 0 || errno != ENOTTY)
        return result;
    switch (request) {
    case TIOCMGET: *arg = lines; return 0;
    case TIOCMSET: lines = *arg; return 0;
    case TIOCMBIS: lines |= *arg; return 0;
    case TIOCMBIC: lines &= ~*arg; return 0;
    }
    return result;
}
