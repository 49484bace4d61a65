/* Stand-in for the Windows window manager functions (user32) that the program calls by P/Invoke and
   that Mono's WinForms does not carry out, built as libuser32.so beside the program so that Mono finds
   it for "user32". Windows are shown and hidden by WinForms itself, so the animation is left out. The
   last four are the ones Mono's own fallback library (libMonoSupportW) gives for user32, kept as it
   gives them now that this library answers for user32. */

/* Shows or hides a window with an animation: the window is already shown or hidden by WinForms. */
int AnimateWindow(void *hwnd, int time, int flags)
{
    return 1;
}

void *FindWindowExW(void *parent, void *childAfter, const void *className, const void *windowName)
{
    return 0;
}

long GetWindowLongA(void *hwnd, int index)
{
    return 0;
}

long SendMessageA(void *hwnd, unsigned int msg, long wParam, long lParam)
{
    return 0;
}

int SetWindowPos(void *hwnd, void *after, int x, int y, int cx, int cy, unsigned int flags)
{
    return 1;
}

/* The window with the keyboard focus: WinForms keeps the focus itself and gives it no Windows handle,
   so there is none here, and a form that looks for its focused control by this handle finds none. */
void *GetFocus(void)
{
    return 0;
}
