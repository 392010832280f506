/* Stand-in for the Windows power calls that the service makes: ExitWindowsEx
   (user32) to shut down or restart, SetSuspendState (powrprof) to hibernate.
   The build makes libuser32.so and libpowrprof.so from this one file. They
   power nothing off; they record each call and its arguments, one line a
   call, in the file named by ESSS_POWER_LOG (else on stderr), and report
   success as the real calls do. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>

static int record(const char *format, ...)
{
    const char *name = getenv("ESSS_POWER_LOG");
    FILE *out = name ? fopen(name, "a") : stderr;
    va_list args;
    if (out == NULL)
        return 0;
    va_start(args, format);
    vfprintf(out, format, args);
    va_end(args);
    if (out != stderr)
        fclose(out);
    return 1;
}

int ExitWindowsEx(int flags, int reserved)
{
    return record("ExitWindowsEx %d %d\n", flags, reserved);
}

int SetSuspendState(int hibernate, int force, int disableWakeEvent)
{
    return record("SetSuspendState %d %d %d\n", hibernate, force, disableWakeEvent);
}
