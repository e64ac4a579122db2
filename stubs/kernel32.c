/* Stand-in for the kernel32 functions that Twain calls, which are Windows's and not to be had
   under Mono. A global memory handle is the memory itself; GlobalFree answers zero on success. */
#include <stdint.h>
#include <stdlib.h>

void *GlobalAlloc(int32_t flags, int32_t bytes) { return calloc(1, bytes); }
void *GlobalLock(void *handle) { return handle; }
void *GlobalUnlock(void *handle) { return NULL; }
void *GlobalFree(void *handle) { free(handle); return NULL; }
