/* Stand-in for the four Windows kernel32 file-mapping calls that F4SMGet.RefreshData makes,
   read-only, on POSIX shared memory: the area named N is /dev/shm/N. A handle is the file
   descriptor plus one, so that 0 means failure. Views lie below 2 GiB, as F4SM keeps their
   addresses in 32-bit Integers. */
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

#define LIMIT 0x80000000u

static struct { uintptr_t address; size_t size; } views[16];

int OpenFileMappingA(int access, int inherit, const char *name)
{
    char path[256];
    snprintf(path, sizeof path, "/%s", name);
    return shm_open(path, O_RDONLY, 0) + 1;
}

int MapViewOfFile(int handle, int access, int offsetHigh, int offsetLow, int bytes)
{
    off_t offset = (off_t)(((uint64_t)(uint32_t)offsetHigh << 32) | (uint32_t)offsetLow);
    size_t size = (uint32_t)bytes;
    struct stat st;
    if (size == 0) {
        if (fstat(handle - 1, &st) != 0 || st.st_size <= offset)
            return 0;
        size = st.st_size - offset;
    }
    int i = 0;
    while (i < 16 && views[i].address)
        i++;
    if (i == 16)
        return 0;
    /* The kernel takes the hint when that range is free; try the next one when it isn't. */
    for (uintptr_t hint = 0x10000000; hint + size <= LIMIT; hint += 0x1000000) {
        void *view = mmap((void *)hint, size, PROT_READ, MAP_SHARED, handle - 1, offset);
        if (view == MAP_FAILED)
            return 0;
        if ((uintptr_t)view + size <= LIMIT) {
            views[i].address = (uintptr_t)view;
            views[i].size = size;
            return (int)(uintptr_t)view;
        }
        munmap(view, size);
    }
    return 0;
}

int UnmapViewOfFile(int address)
{
    for (int i = 0; i < 16; i++) {
        if (views[i].address == (uintptr_t)(uint32_t)address) {
            munmap((void *)views[i].address, views[i].size);
            views[i].address = 0;
            return 1;
        }
    }
    return 0;
}

int CloseHandle(int handle)
{
    return close(handle - 1) == 0;
}
