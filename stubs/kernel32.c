/* Stand-in for the two calls of Windows' kernel32 that WindowsAPI declares: LoadLibraryA and
 * FreeLibrary. Like Windows, a bare name loads from the current folder. A handle is a small
 * positive number; 0 means the library did not load. */
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>

static void *loaded[64];

int LoadLibraryA(const char *name)
{
    char path[1024];
    snprintf(path, sizeof path, strchr(name, '/') ? "%s" : "./%s", name);
    void *lib = dlopen(path, RTLD_NOW);
    for (int i = 0; lib && i < 64; i++)
        if (!loaded[i]) {
            loaded[i] = lib;
            return i + 1;
        }
    if (lib)
        dlclose(lib);
    return 0;
}

int FreeLibrary(int handle)
{
    if (handle < 1 || handle > 64 || !loaded[handle - 1])
        return 0;
    dlclose(loaded[handle - 1]);
    loaded[handle - 1] = NULL;
    return 1;
}
