/* Stand-in of the one user32 function that the plug-in declares: SetFocus keeps the handle of the
   window that has the keyboard focus, and answers whether a window had it before. */
static int focused;

int SetFocus(int hwnd)
{
    int previous = focused;
    focused = hwnd;
    return previous != 0;
}
