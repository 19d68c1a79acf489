/* Stand-in for the three kernel32.dll functions that Core.vb declares, for Mono on Linux.
   Loaded with LD_PRELOAD (see env.sh); a handle is the process id, and the image path comes
   from /proc/PID/exe, written in Windows form. */
#include <stdio.h>
#include <stdint.h>
#include <unistd.h>

static int image_path(intptr_t handle, char *buffer, int size)
{
    char link[32];
    snprintf(link, sizeof link, "/proc/%ld/exe", (long)handle);
    return (int)readlink(link, buffer, size);
}

intptr_t OpenProcess(uint32_t access, int inherit, int pid)
{
    char path[4096];
    return pid > 0 && image_path(pid, path, sizeof path) > 0 ? pid : 0;
}

int QueryFullProcessImageName(intptr_t handle, int flags, char *buffer, int *size)
{
    int length = image_path(handle, buffer, *size);
    if (length <= 0 || length >= *size) return 0;
    buffer[length] = 0;
    for (int i = 0; i < length; i++)
        if (buffer[i] == '/') buffer[i] = '\\';
    *size = length;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    return handle != 0;
}
