/* Stand-in for OutputDebugStringA of the Windows library Kernel32, which acAPI declares and
   Mono cannot load on Linux: the debug text is written to standard error instead of the
   debugger. acAPI.dll.config maps "Kernel32" to this libkernel32.so. */
#include <stdio.h>

void OutputDebugStringA(const char *text)
{
    if (text != NULL) {
        fputs(text, stderr);
        fflush(stderr);
    }
}
