/* Stand-in for the Windows kernel32.dll, built as libkernel32.so for Mono's DllImport:
 * OpenProcess, ReadProcessMemory, WriteProcessMemory and CloseHandle, reading and writing
 * the target process for real with process_vm_readv / process_vm_writev.
 * A handle is the process id itself. */
#define _GNU_SOURCE
#include <stdint.h>
#include <signal.h>
#include <sys/types.h>
#include <sys/uio.h>

void *OpenProcess(int access, int inherit, int pid)
{
    (void)access; (void)inherit;
    if (pid <= 0 || kill(pid, 0) != 0)
        return 0;
    return (void *)(intptr_t)pid;
}

static int transfer(void *process, void *address, void *buffer, size_t size, size_t *done, int write)
{
    struct iovec local = { buffer, size }, remote = { address, size };
    ssize_t n = write ? process_vm_writev((pid_t)(intptr_t)process, &local, 1, &remote, 1, 0)
                      : process_vm_readv((pid_t)(intptr_t)process, &local, 1, &remote, 1, 0);
    if (done)
        *done = n < 0 ? 0 : (size_t)n;
    return n == (ssize_t)size;
}

int ReadProcessMemory(void *process, void *address, void *buffer, size_t size, size_t *read)
{
    return transfer(process, address, buffer, size, read, 0);
}

int WriteProcessMemory(void *process, void *address, void *buffer, size_t size, size_t *written)
{
    return transfer(process, address, buffer, size, written, 1);
}

int CloseHandle(void *handle)
{
    (void)handle;
    return 1;
}
