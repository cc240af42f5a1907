/*
 * Stand-in for the Windows timing calls that RentaTo imports: timeBeginPeriod and timeGetTime
 * from winmm.dll (HighPrecisionTimer), QueryPerformanceCounter and QueryPerformanceFrequency
 * from KERNEL32 (TimingUtils). They do the real work on clock_gettime(CLOCK_MONOTONIC). The
 * build compiles this file into libwinmm.so and libKERNEL32.so beside RentaTo.dll, where Mono
 * looks for those two libraries.
 */
#include <stdint.h>
#include <time.h>

#define NANOSECONDS_PER_SECOND 1000000000LL

static int64_t monotonic_ns(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return (int64_t)now.tv_sec * NANOSECONDS_PER_SECOND + now.tv_nsec;
}

/* The monotonic clock already has nanosecond resolution: any period is accepted (TIMERR_NOERROR). */
uint32_t timeBeginPeriod(uint32_t period)
{
    (void)period;
    return 0;
}

/* Milliseconds of the monotonic clock, wrapping at 2^32 like the Windows call. */
uint32_t timeGetTime(void)
{
    return (uint32_t)(monotonic_ns() / 1000000);
}

/* A nanosecond counter; returns a nonzero BOOL on success. */
int32_t QueryPerformanceCounter(int64_t *count)
{
    *count = monotonic_ns();
    return 1;
}

/* Counts per second of QueryPerformanceCounter. */
int32_t QueryPerformanceFrequency(int64_t *frequency)
{
    *frequency = NANOSECONDS_PER_SECOND;
    return 1;
}
