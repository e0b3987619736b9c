/* Stand-in for Windows' kernel32 on Linux: only the calls HaloMemoryMap makes, OpenProcess,
   ReadProcessMemory and CloseHandle, working on this machine's processes. Built as
   bin/libkernel32.so, the name .NET looks up for DllImport "kernel32". A handle is the process id,
   so closing one has nothing to release. */
#define _GNU_SOURCE
#include <errno.h>
#include <signal.h>
#include <stdint.h>
#include <sys/uio.h>

int OpenProcess(int access, int inherit, int pid)
{
    (void)access;
    (void)inherit;
    if (pid > 0 && (kill(pid, 0) == 0 || errno == EPERM))
        return pid;
    return 0;
}

int ReadProcessMemory(int process, int address, void *buffer, int size, int *read)
{
    struct iovec local = { buffer, (size_t)size };
    struct iovec remote = { (void *)(uintptr_t)(unsigned int)address, (size_t)size };
    ssize_t n = process_vm_readv(process, &local, 1, &remote, 1, 0);
    if (read)
        *read = n < 0 ? 0 : (int)n;
    return n == size;
}

int CloseHandle(int object)
{
    return object != 0;
}
