/* Stand-in for the Windows DLL kernel32.dll: the calls that src/Signal.vb declares. Built as
 * libkernel32.so, which Mono loads for "kernel32". */
#include <string.h>
#include <unistd.h>

void Sleep(int ms) {
    usleep((useconds_t)ms * 1000);
}

void RtlMoveMemory(void *dest, const void *src, int n) {
    memmove(dest, src, n);
}
