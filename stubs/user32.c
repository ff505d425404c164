/*
 * Stand-in for the Windows user32 and kernel32 DLLs, which Mono cannot have here. It is built
 * into libuser32.so and libkernel32.so and placed beside the assemblies that P/Invoke them.
 * It knows no windows: every handle is 0, every text is empty, IsChild is 0. GetCurrentThreadId
 * gives the calling thread's real id.
 */
#define _GNU_SOURCE
#include <unistd.h>
#include <sys/syscall.h>

int GetForegroundWindow(void) { return 0; }
int SetForegroundWindow(int hwnd) { (void)hwnd; return 0; }
int GetFocus(void) { return 0; }
int IsChild(int parent, int hwnd) { (void)parent; (void)hwnd; return 0; }
int GetWindow(int hwnd, int cmd) { (void)hwnd; (void)cmd; return 0; }
int FindWindowA(const char *cls, const char *name) { (void)cls; (void)name; return 0; }
int LockWindowUpdate(int hwnd) { (void)hwnd; return 1; }
int GetWindowThreadProcessId(int hwnd, int pid) { (void)hwnd; (void)pid; return 0; }
int AttachThreadInput(int a, int b, int attach) { (void)a; (void)b; (void)attach; return 0; }

/* WM_GETTEXTLENGTH gives 0 and WM_GETTEXT copies an empty string into a buffer it is handed. */
int SendMessageA(int hwnd, int msg, int wparam, char *lparam)
{
    (void)hwnd;
    if (msg == 0x0D && wparam > 0 && lparam) lparam[0] = 0;
    return 0;
}

int GetCurrentThreadId(void) { return (int)syscall(SYS_gettid); }
