/* Stand-in for user32.dll's ShowWindow (see README): there is no windowing system here, so no
   window is shown and it returns 0, as Windows does for a window that was hidden. */
int ShowWindow(void *hWnd, int nCmdShow)
{
    (void)hWnd, (void)nCmdShow;
    return 0;
}
