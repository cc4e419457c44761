/* Stand-in for the Windows user32.dll, built as libuser32.so for Mono's DllImport.
 * Mono's RichTextBox has no Win32 window messages, so SendMessage does nothing:
 * it returns 0 and leaves the caller's POINTAPI untouched. */
void *SendMessage(void *window, int message, void *wParam, void *lParam)
{
    (void)window; (void)message; (void)wParam; (void)lParam;
    return 0;
}
