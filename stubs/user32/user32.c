/*
 * Stand-in for the one Windows call the game makes, user32's PeekMessageA
 * (GameEngine.AppStillIdle). Built into libuser32.so beside the exe, where Mono finds it for
 * DllImport("user32").
 *
 * The game runs frames while PeekMessageA says no message is waiting. Under Mono's Windows Forms
 * the window's messages arrive on the X server connection, so a message is waiting exactly when
 * that socket has data to read. The message itself is never filled in or removed: the game only
 * asks whether one is there.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <poll.h>
#include <stddef.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>

static int x_connection = -1;

/* The process's socket to the X server: a Unix socket whose peer is under .X11-unix. */
static int find_x_connection(void)
{
    DIR *dir = opendir("/proc/self/fd");
    struct dirent *entry;
    int found = -1;

    if (dir == NULL) return -1;
    while (found < 0 && (entry = readdir(dir)) != NULL) {
        struct sockaddr_un peer;
        socklen_t len = sizeof peer;
        int fd = atoi(entry->d_name);

        if (getpeername(fd, (struct sockaddr *)&peer, &len) == 0 && peer.sun_family == AF_UNIX &&
            len > offsetof(struct sockaddr_un, sun_path) &&
            memmem(peer.sun_path, len - offsetof(struct sockaddr_un, sun_path), ".X11-unix", 9) != NULL)
            found = fd;
    }
    closedir(dir);
    return found;
}

int PeekMessageA(void *msg, int hwnd, int filter_min, int filter_max, int remove)
{
    struct pollfd pending;

    (void)msg; (void)hwnd; (void)filter_min; (void)filter_max; (void)remove;
    if (x_connection < 0) x_connection = find_x_connection();
    if (x_connection < 0) return 0;
    pending.fd = x_connection;
    pending.events = POLLIN;
    pending.revents = 0;
    return poll(&pending, 1, 0) > 0;
}
