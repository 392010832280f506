/* Stand-in for the Windows power calls that the service makes: ExitWindowsEx
   (user32) to shut down or restart, SetSuspendState (powrprof) to hibernate.
   The build makes libuser32.so and libpowrprof.so from this one file. They
   power nothing off; they record each call and its arguments, one line a
   call, in the file named by ESSS_POWER_LOG (else on stderr), and report
   success as the real calls do. */
#include <stdio.h>
#include <stdlib.h>

static int record(const char *call, int a, int b, int c, int count)
{
    const char *name = getenv("ESSS_POWER_LOG");
    FILE *out = name ? fopen(name, "a") : stderr;
    if (out == NULL)
        return 0;
    if (count == 2)
        fprintf(out, "%s %d %d\n", call, a, b);
    else
        fprintf(out, "%s %d %d %d\n", call, a, b, c);
    if (out != stderr)
        fclose(out);
    return 1;
}

int ExitWindowsEx(int flags, int reserved)
{
    return record("ExitWindowsEx", flags, reserved, 0, 2);
}

int SetSuspendState(int hibernate, int force, int disableWakeEvent)
{
    return record("SetSuspendState", hibernate, force, disableWakeEvent, 3);
}
