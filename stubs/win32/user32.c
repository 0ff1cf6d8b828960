/*
 * Stand-in for the user32.dll calls of JMR and JMT. There are no windows here: no window is
 * found, and a message to no window returns 0.
 */
int RegisterWindowMessage(const char *name) { return 0; }
int FindWindow(const char *class_name, const char *window_name) { return 0; }
int GetParent(int hwnd) { return 0; }
int GetWindow(int hwnd, unsigned int cmd) { return 0; }
unsigned int GetWindowThreadProcessId(int hwnd, unsigned int *process_id)
{
    *process_id = 0;
    return 0;
}
int SendMessage(int hwnd, int msg, int wparam, long lparam) { return 0; }
int PostMessage(int hwnd, int msg, int wparam, long lparam) { return 0; }
int SetForegroundWindow(int hwnd) { return 0; }
int ShowWindow(int hwnd, int cmd) { return 0; }
int GetWindowText(int hwnd, char *text, int count)
{
    if (count > 0)
        text[0] = '\0';
    return 0;
}
int SendMessageTimeout(int hwnd, int msg, int wparam, int lparam, int flags, unsigned int timeout, int *result)
{
    *result = 0;
    return 0;
}
