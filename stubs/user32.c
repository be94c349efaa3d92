/* Stand-in for the Windows user32 and kernel32 functions that Module1_PrintSet declares; built as
   libuser32.so and libkernel32.so beside Analog1.exe so that Mono finds them. There are no Windows
   windows or hooks here: the calls succeed and no window is moved. */
int FindWindowA(const char *cls, const char *name) { return 0; }
int UnhookWindowsHookEx(int hook) { return 1; }
int GetWindowLongA(int hwnd, int index) { return 0; }
int SetWindowsHookExA(int id, void *proc, int hmod, int thread) { return 0; }
int SetWindowPos(int hwnd, int after, int x, int y, int cx, int cy, int flags) { return 1; }
int GetWindowRect(int hwnd, int *rect) { rect[0] = rect[1] = rect[2] = rect[3] = 0; return 1; }
int GetCurrentThreadId(void) { return 0; }
