/* Stand-in for the calls that Utilities makes to kernel32.dll: RtlMoveMemory, GetExitCodeProcess
 * and CloseHandle. Here a process handle is the process id. stubs/run builds it into
 * libkernel32.so. */
#include <errno.h>
#include <signal.h>
#include <string.h>

#define STILL_ACTIVE 259

void RtlMoveMemory(void *destination, const void *source, int length)
{
    memmove(destination, source, (size_t)length);
}

/* STILL_ACTIVE while the process runs; fails (0) for one that is gone. */
int GetExitCodeProcess(int process, int *exit_code)
{
    if (kill(process, 0) != 0 && errno != EPERM)
        return 0;
    *exit_code = STILL_ACTIVE;
    return 1;
}

int CloseHandle(int handle)
{
    (void)handle;
    return 1;
}
