/* Stand-in for the Windows kernel32.dll, built as libkernel32.so beside the assemblies, where Mono
 * finds it for `Lib "kernel32"` and `Lib "kernel32.dll"`. Only what the code calls:
 * SetThreadExecutionState (004 Caffeinate; there is no power management to tell here, so it only
 * keeps the thread's state and returns the previous one) and LoadLibraryA / GetProcAddress /
 * FreeLibrary (001 STLINKCanProbeHWInterface) over the dynamic loader. A bare file name is looked
 * for beside this library first (its run path is $ORIGIN), as Windows looks beside the program. */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

#define ES_CONTINUOUS 0x80000000u

static __thread uint32_t execution_state = ES_CONTINUOUS;

uint32_t SetThreadExecutionState(uint32_t flags)
{
    uint32_t previous = execution_state;
    if (flags & ES_CONTINUOUS)
        execution_state = flags;
    return previous;
}

void *LoadLibraryA(const char *path)
{
    return dlopen(path, RTLD_NOW | RTLD_LOCAL);
}

void *GetProcAddress(void *module, const char *name)
{
    return module ? dlsym(module, name) : NULL;
}

int FreeLibrary(void *module)
{
    return module && dlclose(module) == 0;
}
