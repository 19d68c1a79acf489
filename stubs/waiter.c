/* Stand-in for the engine, debug engine and console programs: ignores its arguments and
   waits until it is killed. Native, so that its /proc/PID/exe is the file itself. */
#include <unistd.h>

int main(void)
{
    for (;;) pause();
}
