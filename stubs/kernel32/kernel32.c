/* Stand-in for the four Windows kernel32 file-mapping calls that F4SMGet.RefreshData makes,
   read-only, on POSIX shared memory: the area named N is /dev/shm/N. A handle is the file
   descriptor plus one, so that 0 means failure. */
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

static struct { void *address; size_t size; } views[16];

intptr_t OpenFileMappingA(int access, int inherit, const char *name)
{
    char path[256];
    snprintf(path, sizeof path, "/%s", name);
    return shm_open(path, O_RDONLY, 0) + 1;
}

void *MapViewOfFile(intptr_t handle, int access, int offsetHigh, int offsetLow, size_t size)
{
    off_t offset = (off_t)(((uint64_t)(uint32_t)offsetHigh << 32) | (uint32_t)offsetLow);
    struct stat st;
    if (size == 0) {
        if (fstat(handle - 1, &st) != 0 || st.st_size <= offset)
            return NULL;
        size = st.st_size - offset;
    }
    int i = 0;
    while (i < 16 && views[i].address)
        i++;
    if (i == 16)
        return NULL;
    void *view = mmap(NULL, size, PROT_READ, MAP_SHARED, handle - 1, offset);
    if (view == MAP_FAILED)
        return NULL;
    views[i].address = view;
    views[i].size = size;
    return view;
}

int UnmapViewOfFile(void *address)
{
    for (int i = 0; i < 16; i++) {
        if (views[i].address == address) {
            munmap(address, views[i].size);
            views[i].address = NULL;
            return 1;
        }
    }
    return 0;
}

int CloseHandle(intptr_t handle)
{
    return close(handle - 1) == 0;
}
