/* Stand-in for the handheld's connection manager helper GLib: this machine's network interfaces and name lookup. */
#include <string.h>
#include <netdb.h>
#include <net/if.h>

int ensureconnmgrready(char *error)
{
    return 0;
}

/* The i-th network interface's name, or -1 past the last. */
int enumerateconnections(int index, char *destination)
{
    struct if_nameindex *names = if_nameindex();
    int i = 0;
    while (names && names[i].if_name && i < index)
        i++;
    int found = names && names[i].if_name;
    if (found)
        strcpy(destination, names[i].if_name);
    if (names)
        if_freenameindex(names);
    return found ? 0 : -1;
}

/* Resolves the host named after "http://"; error gets at most 15 characters. */
int ensureconnected(char *error, const char *host, int use_specific, int network)
{
    const char *name = strncmp(host, "http://", 7) == 0 ? host + 7 : host;
    struct addrinfo *found;
    if (getaddrinfo(name, NULL, NULL, &found) != 0) {
        strcpy(error, "host not found");
        return -1;
    }
    freeaddrinfo(found);
    return 0;
}
