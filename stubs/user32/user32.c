/* Stand-in for the Windows user32.dll entry points the Launcher calls, for Mono on Linux, where the
   library does not exist. Mono's DllImport finds this library as libuser32.dll.so beside the program.
   AnimateWindow fades a window out before the program exits: here the window is left as it is. */
int AnimateWindow(void *hwnd, int time, int flags)
{
    (void)hwnd; (void)time; (void)flags;
    return 1;
}
