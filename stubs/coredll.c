/* Stand-in for the handheld's coredll.dll: power policy, window showing and the shell's special folders. */
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>

int PowerPolicyNotify(int message, int on_or_off)
{
    return 1;
}

/* There is no handheld shell here: the window is left as it is. */
int ShowWindow(void *hwnd, int show)
{
    return 1;
}

/* Fills path (MAX_PATH characters) with the folder of a CSIDL under the user's home. */
int SHGetSpecialFolderPath(void *owner, char *path, int folder, int create)
{
    const char *name;
    switch (folder) {
    case 0x00: name = "Desktop"; break;
    case 0x02: name = "Programs"; break;
    case 0x05: name = "Documents"; break;
    case 0x06: name = "Favorites"; break;
    case 0x07: name = "Startup"; break;
    case 0x1A: name = "Application Data"; break;
    default: return 0;
    }
    const char *home = getenv("HOME");
    snprintf(path, 260, "%s/%s", home ? home : "", name);
    if (create)
        mkdir(path, 0755);
    return 1;
}
