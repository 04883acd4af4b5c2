/* Stand-in for Windows' user32.dll, loaded by Mono as libuser32.so.
   RegisterWindowMessage gives one number, from 0xC000 on, to each name (case-insensitive),
   so that a window and its caller in the same process agree on a message. */
#include "names.h"

unsigned int RegisterWindowMessage(const char *name)
{
    return number(name);
}
