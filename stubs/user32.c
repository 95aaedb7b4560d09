/* Stand-in for Windows' user32.dll, for running the component under Mono on X11.
 * It has only the functions that MouseGesture.vb declares. A mouse hook chain is kept here;
 * mouse_event runs it, and what the hooks pass on reaches the X server through XTest. */
#include <stdint.h>
#include <X11/Xlib.h>
#include <X11/extensions/XTest.h>

#define MAX_HOOKS 64
#define HC_ACTION 0
#define WM_MOUSEMOVE 0x200
#define WM_RBUTTONDOWN 0x204
#define WM_RBUTTONUP 0x205
#define MOUSEEVENTF_MOVE 0x1
#define MOUSEEVENTF_RIGHTDOWN 0x8
#define MOUSEEVENTF_RIGHTUP 0x10
#define MOUSEEVENTF_ABSOLUTE 0x8000

typedef int (*HookProc)(int nCode, intptr_t wParam, intptr_t lParam);
typedef struct { int x, y; } Point;
typedef struct { Point pt; void *hwnd; unsigned int wHitTestCode; uintptr_t dwExtraInfo; } MouseHookStruct;

/* The hook chain, head first. */
static struct { int handle; HookProc proc; } hooks[MAX_HOOKS];
static int hookCount, lastHandle;
static Point cursor;
static void *capture;
static Display *display;

int SetWindowsHookEx(int idHook, HookProc proc, void *hMod, int threadId)
{
	if (hookCount == MAX_HOOKS) return 0;
	for (int i = hookCount++; i > 0; i--) hooks[i] = hooks[i - 1];
	hooks[0].handle = ++lastHandle;
	hooks[0].proc = proc;
	return lastHandle;
}

int UnhookWindowsHookEx(int handle)
{
	for (int i = 0; i < hookCount; i++) {
		if (hooks[i].handle != handle) continue;
		for (hookCount--; i < hookCount; i++) hooks[i] = hooks[i + 1];
		return 1;
	}
	return 0;
}

int CallNextHookEx(int handle, int nCode, intptr_t wParam, intptr_t lParam)
{
	for (int i = 0; i + 1 < hookCount; i++) {
		if (hooks[i].handle == handle) return hooks[i + 1].proc(nCode, wParam, lParam);
	}
	return 0;
}

/* Runs the chain for one message; nonzero means a hook swallowed it. */
static int RunHooks(int message)
{
	MouseHookStruct info = { cursor, capture, 0, 0 };
	return hookCount > 0 && hooks[0].proc(HC_ACTION, message, (intptr_t)&info) != 0;
}

static void SendButton(int message, Bool press)
{
	if (!RunHooks(message)) XTestFakeButtonEvent(display, Button3, press, CurrentTime);
}

void mouse_event(int dwFlags, int dx, int dy, int dwData, uintptr_t dwExtraInfo)
{
	if (display == NULL) display = XOpenDisplay(NULL);
	if ((dwFlags & MOUSEEVENTF_MOVE) && (dwFlags & MOUSEEVENTF_ABSOLUTE)) {
		cursor.x = dx;
		cursor.y = dy;
		RunHooks(WM_MOUSEMOVE);
		XTestFakeMotionEvent(display, -1, dx, dy, CurrentTime);
	}
	if (dwFlags & MOUSEEVENTF_RIGHTDOWN) SendButton(WM_RBUTTONDOWN, True);
	if (dwFlags & MOUSEEVENTF_RIGHTUP) SendButton(WM_RBUTTONUP, False);
	XFlush(display);
}

void *SetCapture(void *hWnd)
{
	void *previous = capture;
	capture = hWnd;
	return previous;
}

int ReleaseCapture(void)
{
	capture = NULL;
	return 1;
}
