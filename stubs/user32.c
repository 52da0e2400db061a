/* Stand-in for Windows' user32.dll (built as libuser32.so): only SetForegroundWindow, which the form's Load calls. */
int SetForegroundWindow(void *window)
{
    return 1;
}
