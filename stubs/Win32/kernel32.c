/* Stand-in for the Windows kernel32 functions the program calls by P/Invoke, built as
   libkernel32.so beside the program so that Mono finds it for "kernel32". */
#include <sys/time.h>
#include <time.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

/* The local date and time, to the millisecond. */
void GetLocalTime(SYSTEMTIME *st)
{
    struct timeval now;
    struct tm local;
    gettimeofday(&now, 0);
    localtime_r(&now.tv_sec, &local);
    st->wYear = local.tm_year + 1900;
    st->wMonth = local.tm_mon + 1;
    st->wDayOfWeek = local.tm_wday;
    st->wDay = local.tm_mday;
    st->wHour = local.tm_hour;
    st->wMinute = local.tm_min;
    st->wSecond = local.tm_sec;
    st->wMilliseconds = now.tv_usec / 1000;
}
