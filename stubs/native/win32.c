/* Stand-in for the Windows calls that the service's installer declares:
 * advapi32's OpenSCManagerA, OpenServiceA, DeleteService and CloseServiceHandle over the store of
 * services that stubs/ServiceProcess reads (SERVICE_STORE, default /var/lib/service-store; one
 * file a service), kernel32's GetLastError, and user32's FindWindowA and SendMessageA over X11.
 * A failing call also leaves its error in errno, which Mono keeps as the last Win32 error of a
 * Declare (SetLastError), where Marshal.GetLastWin32Error finds it.
 * Service.dll.config maps advapi32.dll, kernel32 and user32 to this one library. */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <X11/Xlib.h>

#define ERROR_SERVICE_DOES_NOT_EXIST 1060
#define WM_CLOSE 16

static int last_error;
static char *handles[64]; /* handle n names the service file handles[n - 2] */

int GetLastError(void) { return last_error; }

int OpenSCManagerA(const char *machine, const char *database, int desired_access) { return 1; }

int OpenServiceA(int manager, const char *name, int desired_access)
{
    const char *store = getenv("SERVICE_STORE");
    char *path = malloc(4096);
    int i;
    snprintf(path, 4096, "%s/%s", store ? store : "/var/lib/service-store", name);
    if (access(path, F_OK) != 0) {
        free(path);
        errno = last_error = ERROR_SERVICE_DOES_NOT_EXIST;
        return 0;
    }
    for (i = 0; handles[i]; i++)
        ;
    handles[i] = path;
    return i + 2;
}

int DeleteService(int service)
{
    if (unlink(handles[service - 2]) != 0) {
        last_error = errno;
        return 0;
    }
    return 1;
}

int CloseServiceHandle(int handle)
{
    if (handle >= 2) {
        free(handles[handle - 2]);
        handles[handle - 2] = NULL;
    }
    return 1;
}

/* A window may go away while it is searched or sent to; Xlib's default handler would end the process. */
static int ignore(Display *display, XErrorEvent *error) { return 0; }

static Window find(Display *display, Window window, const char *title)
{
    Window root, parent, *children, found = 0;
    unsigned int count, i;
    char *name = NULL;
    if (XFetchName(display, window, &name) && strcmp(name, title) == 0)
        found = window;
    if (name)
        XFree(name);
    if (!found && XQueryTree(display, window, &root, &parent, &children, &count)) {
        for (i = 0; i < count && !found; i++)
            found = find(display, children[i], title);
        if (children)
            XFree(children);
    }
    return found;
}

int FindWindowA(const char *class_name, const char *title)
{
    Display *display = XOpenDisplay(NULL);
    Window found;
    if (!display)
        return 0;
    XSetErrorHandler(ignore);
    found = find(display, DefaultRootWindow(display), title);
    XCloseDisplay(display);
    return (int)found;
}

/* Sends WM_CLOSE as the window manager's WM_DELETE_WINDOW, which Mono hands to WndProc as 16. */
int SendMessageA(int hwnd, int msg, int wparam, int lparam)
{
    Display *display = XOpenDisplay(NULL);
    XEvent event;
    if (!display)
        return 0;
    XSetErrorHandler(ignore);
    if (msg == WM_CLOSE) {
        memset(&event, 0, sizeof event);
        event.xclient.type = ClientMessage;
        event.xclient.window = hwnd;
        event.xclient.message_type = XInternAtom(display, "WM_PROTOCOLS", False);
        event.xclient.format = 32;
        event.xclient.data.l[0] = XInternAtom(display, "WM_DELETE_WINDOW", False);
        event.xclient.data.l[1] = CurrentTime;
        XSendEvent(display, hwnd, False, NoEventMask, &event);
        XSync(display, False);
    }
    XCloseDisplay(display);
    return 0;
}
