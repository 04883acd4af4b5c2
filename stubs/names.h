/* A table of names, numbered from 0xC000 on as Windows numbers registered messages and atoms:
   the same name (case-insensitive) always has the same number; 0 for none. */
#include <strings.h>
#include <string.h>

#define MAX_NAMES 0x3FFF

static char *names[MAX_NAMES];
static unsigned int count;

static unsigned int number(const char *name)
{
    unsigned int i;
    if (name == NULL || *name == '\0')
        return 0;
    for (i = 0; i < count; i++)
        if (strcasecmp(names[i], name) == 0)
            return 0xC000 + i;
    if (count == MAX_NAMES)
        return 0;
    names[count] = strdup(name);
    return 0xC000 + count++;
}
