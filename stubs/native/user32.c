/* Stand-in for the two calls of Windows' user32 that the uEnergyTest app (Testdialog.OnLoad) makes:
 * GetSystemMenu and AppendMenuA. Mono's windows have no system menu, so the menu handle is the
 * window's and appended items are only counted. Mono loads Lib "user32" as libuser32.so (Makefile). */

static int items;

int GetSystemMenu(int hwnd, int revert)
{
    (void)revert;
    return hwnd;
}

int AppendMenuA(int menu, int flags, int id, const char *text)
{
    (void)flags; (void)id; (void)text;
    if (!menu)
        return 0;
    items++;
    return 1;
}
