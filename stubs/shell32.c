/* Stand-in for the Windows shell's shell32.dll, which this machine lacks: only SHChangeNotify,
   in the signature of Module1's Declare, telling on stderr what it was told. Built by gcc into
   libshell32.so, which Mono loads for Lib "shell32.dll". */
#include <stdio.h>

void SHChangeNotify(int wEventId, int uFlags, const void *dwItem1, const void *dwItem2)
{
    (void)dwItem1;
    (void)dwItem2;
    fprintf(stderr, "SHChangeNotify(wEventId=0x%X, uFlags=0x%X)\n", (unsigned)wEventId, (unsigned)uFlags);
}
