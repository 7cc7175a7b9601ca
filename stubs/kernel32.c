/* Stand-in for the two kernel32 functions that ClipboardTool calls, for Mono on Linux, which
   loads it as libkernel32.so from the program's folder: GetCurrentProcess answers the
   pseudo-handle of the calling process, and TerminateProcess ends the process with the exit
   code asked for. */
#include <stdint.h>
#include <unistd.h>

void *GetCurrentProcess(void)
{
    return (void *)(intptr_t)-1;
}

int TerminateProcess(void *process, unsigned int exitCode)
{
    if (process != (void *)(intptr_t)-1)
        return 0;
    _exit((int)exitCode);
}
