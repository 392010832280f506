/* Stand-in for the Windows user32 DLL: only ExitWindowsEx, which the
   service calls to shut down, restart or hibernate. It does not power
   anything off; it records the flags it was asked for, one line a call,
   in the file named by ESSS_EXITWINDOWSEX_LOG (else on stderr), and
   reports success as the real call does. */
#include <stdio.h>
#include <stdlib.h>

int ExitWindowsEx(int flags, int reserved)
{
    const char *name = getenv("ESSS_EXITWINDOWSEX_LOG");
    FILE *out = name ? fopen(name, "a") : stderr;
    if (out == NULL)
        return 0;
    fprintf(out, "ExitWindowsEx %d %d\n", flags, reserved);
    if (out != stderr)
        fclose(out);
    return 1;
}
