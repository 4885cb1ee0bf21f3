/* Stands in for winmm.dll on this machine: only timeGetTime, which cAVI uses as its clock. */
#include <stdint.h>
#include <time.h>

/* Milliseconds from a monotonic clock; like Windows, the value wraps around. */
uint32_t timeGetTime(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint32_t)(t.tv_sec * 1000u + t.tv_nsec / 1000000);
}
