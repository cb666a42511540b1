/* Stand-in for the parts of Windows' user32, shell32 and ole32 that BFShellHelper calls, which
   can't be had here. win32.targets builds it into libuser32.so, libshell32.so and libole32.so,
   where Mono looks for "user32.dll" and the others; strings come as UTF-8. Printing an item
   stands in for the shell showing the menu. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

static intptr_t last_menu;

intptr_t CreatePopupMenu(void) { return ++last_menu; }

int AppendMenu(intptr_t menu, int flags, int id, const char *text)
{
    printf("menu %ld, appended: id %d, flags 0x%x, \"%s\"\n", (long)menu, id, flags, text);
    return fflush(stdout) == 0;
}

int InsertMenu(intptr_t menu, int position, int flags, int id, const char *text)
{
    printf("menu %ld, inserted at %d: id %d, flags 0x%x, \"%s\"\n", (long)menu, position, id, flags, text);
    return fflush(stdout) == 0;
}

/* drop is a DROPFILES block: its first field is the offset of the names, each ANSI and ended by a
   NUL, with one more NUL after the last. */
unsigned DragQueryFile(const char *drop, unsigned index, char *file, unsigned cch)
{
    unsigned count = 0;
    for (const char *name = drop + *(const uint32_t *)drop; *name; name += strlen(name) + 1, count++) {
        if (count != index) continue;
        if (!file) return strlen(name);
        snprintf(file, cch, "%s", name);
        return strlen(file);
    }
    return index == 0xFFFFFFFFu ? count : 0;
}

typedef struct { uint32_t tymed; void *data; void *release_owner; } STGMEDIUM;

void ReleaseStgMedium(STGMEDIUM *medium)
{
    if (medium->tymed == 1) free(medium->data); /* TYMED_HGLOBAL, which Mono allocates with malloc */
    medium->data = NULL;
}
