/* Stand-in for Windows' user32.dll, loaded by Mono as libuser32.so.
   RegisterWindowMessage gives one number, from 0xC000 on, to each name (case-insensitive),
   so that a window and its caller in the same process agree on a message. */
#include <strings.h>
#include <string.h>

#define MAX_MESSAGES 0x3FFF

static char *names[MAX_MESSAGES];
static unsigned int count;

unsigned int RegisterWindowMessage(const char *name)
{
    unsigned int i;
    if (name == NULL || *name == '\0')
        return 0;
    for (i = 0; i < count; i++)
        if (strcasecmp(names[i], name) == 0)
            return 0xC000 + i;
    if (count == MAX_MESSAGES)
        return 0;
    names[count] = strdup(name);
    return 0xC000 + count++;
}
