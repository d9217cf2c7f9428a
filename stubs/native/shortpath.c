/* Stand-in for kernel32.dll's GetShortPathName (toDMS.GetTempDir), mapped in by
   src/Outlook_Integration2010.dll.config. On Linux a path's short form is the path itself: it is
   copied into the caller's buffer. Mono hands "Auto" strings over as UTF-8, so the length returned is
   counted in .NET characters (UTF-16 units), as the caller cuts the buffer with it; a buffer too small
   gets the size needed. */
#include <string.h>

int GetShortPathName(const char *longPath, char *shortPath, int bufferSize)
{
    int bytes = (int)strlen(longPath), chars = 0;
    for (const unsigned char *p = (const unsigned char *)longPath; *p; p++)
        if ((*p & 0xC0) != 0x80)
            chars += *p >= 0xF0 ? 2 : 1;
    if (bytes >= bufferSize)
        return chars + 1;
    memcpy(shortPath, longPath, bytes + 1);
    return chars;
}
