/* Stand-in for two Windows entry points that Mono does not provide on Linux:
 * user32 HideCaret (Mono's user32 support library lacks it) and kernel32 IsWow64Process
 * (there is no kernel32). Syvivex.dll.config maps those names to this library.
 * Build: gcc -shared -fPIC -o libsyvivexwinapi.so winapi.c */
#include <stdint.h>

/* There is no system caret to hide here: the call succeeds. */
int HideCaret(void *hWnd)
{
    (void)hWnd;
    return 1;
}

/* Not a 32-bit process on a 64-bit Windows: *wow64 is false, and the call succeeds. */
int IsWow64Process(void *hProcess, int32_t *wow64)
{
    (void)hProcess;
    if (wow64)
        *wow64 = 0;
    return 1;
}
