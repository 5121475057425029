/* Stand-in for the Windows kernel32 named-pipe calls that Form1 (src/Form1.vb) declares:
 * libkernel32.so, found by Mono on the library path. A pipe \\.\pipe\NAME is served as
 * the Unix-domain socket /tmp/NAME; only the calls and meanings that Form1 uses are here. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

#define MAX_HANDLES 64
#define INVALID_HANDLE_VALUE (-1)

static struct {
    int used, listen_fd, client_fd;
    char path[sizeof(((struct sockaddr_un *)0)->sun_path)];
} handles[MAX_HANDLES];

/* Handles are table indexes from 1 up, so 0 and -1 stay free for failures. */
static int new_handle(void)
{
    for (int h = 1; h < MAX_HANDLES; h++)
        if (!handles[h].used) {
            handles[h].used = 1;
            handles[h].listen_fd = handles[h].client_fd = -1;
            handles[h].path[0] = 0;
            return h;
        }
    return 0;
}

static int valid(int32_t h) { return h > 0 && h < MAX_HANDLES && handles[h].used; }

int32_t CreateEventA(int32_t attributes, int32_t manual_reset, int32_t initial_state, const char *name)
{
    return new_handle();
}

int32_t CreateNamedPipeA(const char *name, int32_t open_mode, int32_t pipe_mode, int32_t max_instances,
                         int32_t out_size, int32_t in_size, int32_t timeout, void *security)
{
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    const char *base = strrchr(name, '\\');
    int h = new_handle();
    if (!h)
        return INVALID_HANDLE_VALUE;
    snprintf(handles[h].path, sizeof handles[h].path, "/tmp/%s", base ? base + 1 : name);
    strcpy(addr.sun_path, handles[h].path);
    handles[h].listen_fd = socket(AF_UNIX, SOCK_STREAM, 0);
    unlink(addr.sun_path);
    if (handles[h].listen_fd < 0 || bind(handles[h].listen_fd, (struct sockaddr *)&addr, sizeof addr) < 0 ||
        listen(handles[h].listen_fd, max_instances) < 0) {
        if (handles[h].listen_fd >= 0)
            close(handles[h].listen_fd);
        handles[h].used = 0;
        return INVALID_HANDLE_VALUE;
    }
    return h;
}

/* Waits for one client and ties it to the pipe handle. */
int32_t ConnectNamedPipe(int32_t h, void *overlapped)
{
    int fd;
    if (!valid(h) || handles[h].listen_fd < 0)
        return 0;
    do
        fd = accept(handles[h].listen_fd, NULL, NULL);
    while (fd < 0 && errno == EINTR);
    if (fd < 0)
        return 0;
    handles[h].client_fd = fd;
    return 1;
}

/* Fills the whole count asked, or what is left when the client closes. */
int32_t ReadFile(int32_t h, uint8_t *buffer, int32_t count, int32_t *read_count, void *overlapped)
{
    int32_t got = 0;
    while (valid(h) && got < count) {
        ssize_t r = recv(handles[h].client_fd, buffer + got, count - got, 0);
        if (r < 0 && errno == EINTR)
            continue;
        if (r <= 0)
            break;
        got += r;
    }
    if (read_count)
        *read_count = got;
    return got == count;
}

/* Writes the whole buffer; 0 bytes once the client is gone, without SIGPIPE. */
int32_t WriteFile(int32_t h, const uint8_t *buffer, int32_t count, int32_t *written, void *overlapped)
{
    int32_t sent = 0;
    while (valid(h) && sent < count) {
        ssize_t w = send(handles[h].client_fd, buffer + sent, count - sent, MSG_NOSIGNAL);
        if (w < 0 && errno == EINTR)
            continue;
        if (w <= 0)
            break;
        sent += w;
    }
    if (written)
        *written = sent;
    return sent == count;
}

int32_t FlushFileBuffers(int32_t h) { return valid(h); }

int32_t DisconnectNamedPipe(int32_t h)
{
    if (!valid(h))
        return 0;
    if (handles[h].client_fd >= 0)
        close(handles[h].client_fd);
    handles[h].client_fd = -1;
    return 1;
}

int32_t CloseHandle(int32_t h)
{
    if (!DisconnectNamedPipe(h))
        return 0;
    if (handles[h].listen_fd >= 0) {
        close(handles[h].listen_fd);
        unlink(handles[h].path);
    }
    handles[h].used = 0;
    return 1;
}
