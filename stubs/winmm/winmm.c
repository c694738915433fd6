/* Stand-in for winmm.dll's PlaySound (a Windows DLL and a sound device): prints what it is asked
   to play. Mono loads it as libwinmm.so from beside the assembly that declares it. */
#include <stdio.h>

int PlaySound(const char *sound, int module, int flags)
{
    printf("PlaySound %s flags 0x%X\n", sound, flags);
    fflush(stdout);
    return 1;
}
