/* Stand-in for the Windows kernel32 library: Mono loads libkernel32.so for "kernel32".
   Only GetTickCount, the one member that MainFrame calls. */
#include <time.h>

/* Milliseconds from a monotonic clock. */
unsigned int GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (unsigned int)(now.tv_sec * 1000 + now.tv_nsec / 1000000);
}
