/* Stand-in for the two kernel32 functions that CardTerminal calls, LoadLibrary and
   GetProcAddress, over dlopen and dlsym, built as libkernel32.so for Mono's Lib "kernel32".
   CardTerminal keeps the module handle in an Integer, so the handle is an index into a table of
   dlopen handles; 0 means failure, and a library loaded again gets the handle it has, as with
   LoadLibrary. */
#include <dlfcn.h>

static void *modules[64];
static int count;

int LoadLibrary(const char *path)
{
    void *h = dlopen(path, RTLD_NOW);
    int i;
    for (i = 1; i <= count; i++)
        if (modules[i] == h)
            return i;
    if (!h || count == 63)
        return 0;
    modules[++count] = h;
    return count;
}

void *GetProcAddress(int module, const char *name)
{
    return module > 0 && module <= count ? dlsym(modules[module], name) : 0;
}
