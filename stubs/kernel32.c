/* Stand-in for Windows' kernel32.dll, built as libkernel32.so: the global atom table of this
   process. GlobalAddAtom gives one atom, from 0xC000 on, to each name (case-insensitive);
   GlobalGetAtomName copies an atom's name back, as the caller of the download helper does.
   Mono's own configuration sends kernel32.dll to the runtime itself, so the library is preloaded
   (LD_PRELOAD), where the runtime finds its functions. */
#include "names.h"

unsigned short GlobalAddAtom(const char *name)
{
    return number(name);
}

unsigned int GlobalGetAtomName(unsigned short atom, char *buffer, int size)
{
    size_t length;
    if (atom < 0xC000 || atom - 0xC000 >= count || buffer == NULL || size <= 0)
        return 0;
    length = strlen(names[atom - 0xC000]);
    if (length >= (size_t)size)
        length = size - 1;
    memcpy(buffer, names[atom - 0xC000], length);
    buffer[length] = '\0';
    return length;
}
