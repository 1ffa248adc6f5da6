/* Stand-in for kernel32.dll. Mono's own config sends kernel32.dll to the process's own symbols
 * (__Internal), so this library is loaded with LD_PRELOAD. */
#define _GNU_SOURCE
#include <malloc.h>
#include <stdio.h>
#include <unistd.h>

int GetCurrentThreadId(void) {
    return gettid();
}

/* The Linux counterpart of trimming the working set: hand freed heap memory back to the system. */
int SetProcessWorkingSetSize(void *process, long minimum, long maximum) {
    int released = malloc_trim(0);
    fprintf(stderr, "kernel32 stand-in: SetProcessWorkingSetSize process=%p min=%ld max=%ld trimmed=%d\n",
            process, minimum, maximum, released);
    return 1;
}
