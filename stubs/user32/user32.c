/* Stand-in for the Windows user32.dll call FindWindow, which Mono does not have: it looks for a
   top-level X11 window with the given title and returns its id, or 0. The class name is ignored.
   Mono passes the strings as UTF-8. Built as libuser32.so beside the add-in. */
#include <stdint.h>
#include <string.h>
#include <X11/Xlib.h>

static Window find(Display *display, Window window, const char *title)
{
    char *name = NULL;
    Window root, parent, *children = NULL, found = 0;
    unsigned int count = 0, i;
    if (XFetchName(display, window, &name) && name) {
        if (strcmp(name, title) == 0)
            found = window;
        XFree(name);
    }
    if (!found && XQueryTree(display, window, &root, &parent, &children, &count)) {
        for (i = 0; i < count && !found; i++)
            found = find(display, children[i], title);
        if (children)
            XFree(children);
    }
    return found;
}

intptr_t FindWindow(const char *className, const char *windowName)
{
    Display *display;
    Window found;
    (void)className;
    if (windowName == NULL || (display = XOpenDisplay(NULL)) == NULL)
        return 0;
    found = find(display, DefaultRootWindow(display), windowName);
    XCloseDisplay(display);
    return (intptr_t)found;
}
