/*
 * Stand-in for shell32.dll's SHGetSpecialFolderPath: each special folder that JMR and JMT ask
 * for is a folder under the user's home. Nothing is created.
 */
#include <stdio.h>
#include <stdlib.h>

#define CSIDL_COMMON_DESKTOPDIRECTORY 0x19
#define CSIDL_PROGRAM_FILES 0x26

int SHGetSpecialFolderPath(void *owner, char *path, int folder, int create)
{
    const char *home = getenv("HOME");
    const char *name;
    switch (folder) {
    case CSIDL_COMMON_DESKTOPDIRECTORY: name = "Desktop"; break;
    case CSIDL_PROGRAM_FILES: name = "Program Files"; break;
    default: path[0] = '\0'; return 0;
    }
    snprintf(path, 260, "%s/%s", home ? home : "", name);
    return 1;
}
