/* Stand-in for Windows' kernel32.dll (built as libkernel32.so): only Sleep, which Module1 declares. */
#include <time.h>

void Sleep(unsigned milliseconds)
{
    struct timespec t = { milliseconds / 1000, (milliseconds % 1000) * 1000000 };
    nanosleep(&t, NULL);
}
