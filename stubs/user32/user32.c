/* Stand-in for user32, the Windows DLL that the main window calls to find MediaPortal's window and
   to give it the focus again. Built as libuser32.so beside the plug-in, where Mono finds it. */

static void *myForeground = (void *)1; /* at first the host's window */

void *GetForegroundWindow(void) { return myForeground; }

int SetForegroundWindow(void *hWnd) { myForeground = hWnd; return 1; }

void *FindWindow(const char *lpClassName, const char *lpWindowName) { return 0; }
