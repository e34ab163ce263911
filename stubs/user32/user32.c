/* Stand-in for the one Windows user32 call of PELLEVIA (FlashWindow, through DllImport("User32.dll")),
   which Mono does not have: flashing a window's caption to draw the eye is left to the desktop here, so
   the call does nothing and reports that the window was not active. Built into libUser32.so beside
   PelleVia.exe. */
int FlashWindow(void *hWnd, int invert)
{
    (void)hWnd;
    (void)invert;
    return 0;
}
