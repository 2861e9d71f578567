/* Stand-in for Windows CE's coredll.dll (Mono loads libcoredll.so for it): the local-memory calls
 * that 012's Marshal.vb declares, on the C heap. */
#include <stdint.h>
#include <stdlib.h>

#define LMEM_ZEROINIT 0x40

void *LocalAlloc(int flags, int bytes)
{
    return (flags & LMEM_ZEROINIT) ? calloc(1, bytes) : malloc(bytes);
}

void *LocalFree(void *mem)
{
    free(mem);
    return NULL;
}

void *LocalReAlloc(void *mem, int64_t bytes, int64_t flags)
{
    return realloc(mem, (size_t)bytes);
}
