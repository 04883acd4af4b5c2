/* Stand-in for Windows Installer's msi.dll, loaded by Mono as libmsi.so: what the installer
   library (Microsoft.Deployment.WindowsInstaller) calls for one session's properties and its log.
   Strings are UTF-16. The session is this process: every install handle shares one property
   table, no run mode is set, and each logged record's text is written to standard output. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234
#define FIRST_RECORD 0x1000
#define MAX_RECORDS 1024

typedef uint16_t wchar;

struct property { wchar *name, *value; struct property *next; };
struct record { unsigned int fields; wchar **values; };

static const wchar empty[1];
static struct property *properties;
static struct record *records[MAX_RECORDS];

static size_t wlen(const wchar *s) { size_t n = 0; while (s && s[n]) n++; return n; }

static wchar *wdup(const wchar *s)
{
    size_t n = wlen(s);
    wchar *copy = malloc((n + 1) * sizeof(wchar));
    memcpy(copy, s ? s : empty, n * sizeof(wchar));
    copy[n] = 0;
    return copy;
}

static int wequal(const wchar *a, const wchar *b)
{
    size_t n = wlen(a);
    return n == wlen(b) && memcmp(a, b, n * sizeof(wchar)) == 0;
}

static struct property **find(const wchar *name)
{
    struct property **p = &properties;
    while (*p && !wequal((*p)->name, name))
        p = &(*p)->next;
    return p;
}

static struct record *record(int handle)
{
    if (handle < FIRST_RECORD || handle >= FIRST_RECORD + MAX_RECORDS)
        return NULL;
    return records[handle - FIRST_RECORD];
}

/* Copies value into buffer as Windows Installer does: 234 and the needed length when short. */
static unsigned int copy_out(const wchar *value, wchar *buffer, uint32_t *length)
{
    size_t n = wlen(value);
    if (length == NULL)
        return ERROR_INVALID_PARAMETER;
    if (buffer == NULL || *length <= n) {
        if (buffer != NULL && *length > 0)
            buffer[0] = 0;
        *length = n;
        return ERROR_MORE_DATA;
    }
    memcpy(buffer, value ? value : empty, n * sizeof(wchar));
    buffer[n] = 0;
    *length = n;
    return ERROR_SUCCESS;
}

unsigned int MsiSetProperty(int install, const wchar *name, const wchar *value)
{
    struct property **p;
    if (name == NULL || *name == 0)
        return ERROR_INVALID_PARAMETER;
    p = find(name);
    if (*p) {
        free((*p)->value);
        (*p)->value = wdup(value);
    } else {
        *p = calloc(1, sizeof(struct property));
        (*p)->name = wdup(name);
        (*p)->value = wdup(value);
    }
    return ERROR_SUCCESS;
}

unsigned int MsiGetProperty(int install, const wchar *name, wchar *buffer, uint32_t *length)
{
    struct property *p;
    if (name == NULL)
        return ERROR_INVALID_PARAMETER;
    p = *find(name);
    return copy_out(p ? p->value : NULL, buffer, length);
}

int MsiGetMode(int install, unsigned int mode)
{
    return 0;
}

int MsiCreateRecord(unsigned int fields)
{
    int i;
    for (i = 0; i < MAX_RECORDS; i++)
        if (records[i] == NULL) {
            records[i] = calloc(1, sizeof(struct record));
            records[i]->fields = fields;
            records[i]->values = calloc(fields + 1, sizeof(wchar *));
            return FIRST_RECORD + i;
        }
    return 0;
}

unsigned int MsiRecordGetFieldCount(int handle)
{
    struct record *r = record(handle);
    return r ? r->fields : (unsigned int)-1;
}

unsigned int MsiRecordSetString(int handle, unsigned int field, const wchar *value)
{
    struct record *r = record(handle);
    if (r == NULL)
        return ERROR_INVALID_HANDLE;
    if (field > r->fields)
        return ERROR_INVALID_PARAMETER;
    free(r->values[field]);
    r->values[field] = wdup(value);
    return ERROR_SUCCESS;
}

/* Writes field 0 of the record, as UTF-8, on a line of its own; answers IDOK. */
int MsiProcessMessage(int install, unsigned int type, int handle)
{
    struct record *r = record(handle);
    const wchar *s;
    if (r == NULL)
        return -1;
    for (s = r->values[0]; s && *s; s++) {
        unsigned int c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        if (c < 0x80)
            putchar(c);
        else if (c < 0x800)
            printf("%c%c", 0xC0 | c >> 6, 0x80 | (c & 0x3F));
        else if (c < 0x10000)
            printf("%c%c%c", 0xE0 | c >> 12, 0x80 | (c >> 6 & 0x3F), 0x80 | (c & 0x3F));
        else
            printf("%c%c%c%c", 0xF0 | c >> 18, 0x80 | (c >> 12 & 0x3F), 0x80 | (c >> 6 & 0x3F), 0x80 | (c & 0x3F));
    }
    putchar('\n');
    fflush(stdout);
    return 1;
}

unsigned int MsiCloseHandle(int handle)
{
    struct record *r = record(handle);
    unsigned int i;
    if (r != NULL) {
        for (i = 0; i <= r->fields; i++)
            free(r->values[i]);
        free(r->values);
        free(r);
        records[handle - FIRST_RECORD] = NULL;
    }
    return ERROR_SUCCESS;
}
