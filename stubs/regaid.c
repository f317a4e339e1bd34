/* Stand-in for the native regaid.dll, which can't be had here: it keeps the version string that
   JalneRo hands to SetVerVB and gives it back through GetCurVerVB. */
#include <string.h>

static char version[256];

void SetVerVB(const char *ver)
{
    strncpy(version, ver ? ver : "", sizeof version - 1);
}

/* Copies the version into the caller's buffer, as far as the buffer's text reaches, and returns
   the version's length. */
int GetCurVerVB(char *buffer)
{
    size_t length = strlen(version);
    if (buffer) {
        size_t room = strlen(buffer);
        memcpy(buffer, version, length < room ? length : room);
    }
    return (int)length;
}
