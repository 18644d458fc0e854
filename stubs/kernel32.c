/* Stand-in for the two kernel32.dll functions the install verifier calls (Windows DLLs can't be
   had under Mono). Mono looks kernel32 imports up among the process's own symbols, so this
   library is loaded with LD_PRELOAD. A thread handle is the pthread_t of the thread. */
#define _GNU_SOURCE
#include <pthread.h>
#include <sched.h>
#include <stdint.h>

void *GetCurrentThread(void)
{
    return (void *)pthread_self();
}

/* Pins the thread to the processors whose bits are set in the mask and returns the previous
   mask, or 0 on failure. */
uintptr_t SetThreadAffinityMask(void *thread, uintptr_t mask)
{
    cpu_set_t previous, wanted;
    uintptr_t result = 0;
    if (pthread_getaffinity_np((pthread_t)thread, sizeof previous, &previous) != 0)
        return 0;
    CPU_ZERO(&wanted);
    for (int cpu = 0; cpu < (int)(8 * sizeof mask); cpu++) {
        if (mask & ((uintptr_t)1 << cpu))
            CPU_SET(cpu, &wanted);
        if (CPU_ISSET(cpu, &previous))
            result |= (uintptr_t)1 << cpu;
    }
    if (pthread_setaffinity_np((pthread_t)thread, sizeof wanted, &wanted) != 0)
        return 0;
    return result;
}
