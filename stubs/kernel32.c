/* Stand-in for the Windows kernel32 and advapi32 members that Form1 declares and calls,
 * built as libkernel32.so, with libadvapi32.so a link to it, so that Mono finds Lib "kernel32"
 * and Lib "advapi32.dll" in one library with one handle table. The named pipe \\.\pipe\NAME is
 * a Unix socket NAME in the folder that NAMED_PIPE_DIR names (by default TMPDIR, else /tmp).
 * Form1 keeps handles and pointers in 32-bit Integers, so every handle given out is a small
 * number into the table below. As on Windows, a pipe made with a null DACL is open to everyone
 * (mode 0666); else it gets its creator's default access (0600). */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <unistd.h>

#define MAX_HANDLES 64

enum kind { FREE, MEMORY, EVENT, PIPE };

static struct handle {
    enum kind kind;
    void *memory;
    int dacl_present, dacl;
    int listener, client;
    char path[sizeof(((struct sockaddr_un *)0)->sun_path)];
} handles[MAX_HANDLES];

struct security_attributes {
    int length, descriptor, inherit;
};

static int new_handle(enum kind kind)
{
    for (int h = 1; h < MAX_HANDLES; h++)
        if (handles[h].kind == FREE) {
            memset(&handles[h], 0, sizeof handles[h]);
            handles[h].kind = kind;
            handles[h].listener = handles[h].client = -1;
            return h;
        }
    return 0;
}

static struct handle *get(int h, enum kind kind)
{
    return h > 0 && h < MAX_HANDLES && handles[h].kind == kind ? &handles[h] : NULL;
}

int GlobalAlloc(int flags, int bytes)
{
    int h = new_handle(MEMORY);
    (void)flags;
    if (h && !(handles[h].memory = calloc(1, bytes > 0 ? bytes : 1))) {
        handles[h].kind = FREE;
        return 0;
    }
    return h;
}

int GlobalFree(int h)
{
    struct handle *m = get(h, MEMORY);
    if (!m)
        return h;
    free(m->memory);
    m->kind = FREE;
    return 0;
}

int InitializeSecurityDescriptor(int descriptor, int revision)
{
    return get(descriptor, MEMORY) != NULL && revision == 1;
}

int SetSecurityDescriptorDacl(int descriptor, int present, int dacl, int defaulted)
{
    struct handle *m = get(descriptor, MEMORY);
    (void)defaulted;
    if (m)
        m->dacl_present = present, m->dacl = dacl;
    return m != NULL;
}

int CreateEventA(int attributes, int manual_reset, int initial_state, const char *name)
{
    (void)attributes, (void)manual_reset, (void)initial_state, (void)name;
    return new_handle(EVENT);
}

int CreateNamedPipeA(const char *name, int open_mode, int pipe_mode, int max_instances,
                     int out_size, int in_size, int timeout, struct security_attributes *security)
{
    struct sockaddr_un address = { .sun_family = AF_UNIX };
    struct handle *descriptor = security ? get(security->descriptor, MEMORY) : NULL;
    const char *dir = getenv("NAMED_PIPE_DIR"), *base = strrchr(name, '\\');
    int h = new_handle(PIPE);
    (void)open_mode, (void)pipe_mode, (void)max_instances, (void)out_size, (void)in_size;
    (void)timeout;
    if (!dir)
        dir = getenv("TMPDIR");
    snprintf(address.sun_path, sizeof address.sun_path, "%s/%s", dir ? dir : "/tmp",
             base ? base + 1 : name);
    if (!h)
        return -1;
    strcpy(handles[h].path, address.sun_path);
    unlink(address.sun_path);
    handles[h].listener = socket(AF_UNIX, SOCK_STREAM, 0);
    if (handles[h].listener < 0 ||
        bind(handles[h].listener, (struct sockaddr *)&address, sizeof address) < 0 ||
        chmod(address.sun_path,
              descriptor && descriptor->dacl_present && !descriptor->dacl ? 0666 : 0600) < 0 ||
        listen(handles[h].listener, 1) < 0) {
        if (handles[h].listener >= 0)
            close(handles[h].listener);
        handles[h].kind = FREE;
        return -1;
    }
    return h;
}

int ConnectNamedPipe(int h, void *overlapped)
{
    struct handle *p = get(h, PIPE);
    (void)overlapped;
    if (!p || p->client >= 0)
        return 0;
    do
        p->client = accept(p->listener, NULL, NULL);
    while (p->client < 0 && errno == EINTR);
    return p->client >= 0;
}

int DisconnectNamedPipe(int h)
{
    struct handle *p = get(h, PIPE);
    if (!p)
        return 0;
    if (p->client >= 0)
        close(p->client);
    p->client = -1;
    return 1;
}

/* Reads n bytes from the client into buffer. */
static int receive(struct handle *p, unsigned char *buffer, int n)
{
    int got = 0;
    while (p && p->client >= 0 && got < n) {
        ssize_t r = recv(p->client, buffer + got, n - got, 0);
        if (r < 0 && errno == EINTR)
            continue;
        if (r <= 0)
            break;
        got += r;
    }
    return got;
}

int ReadFile(int h, unsigned char *buffer, int n, int *read, void *overlapped)
{
    (void)overlapped;
    *read = receive(get(h, PIPE), buffer, n);
    return get(h, PIPE) != NULL && *read == (n > 0 ? n : 0);
}

int WriteFile(int h, const unsigned char *buffer, int n, int *written, void *overlapped)
{
    struct handle *p = get(h, PIPE);
    (void)overlapped;
    *written = 0;
    while (p && p->client >= 0 && *written < n) {
        ssize_t r = send(p->client, buffer + *written, n - *written, MSG_NOSIGNAL);
        if (r < 0 && errno == EINTR)
            continue;
        if (r <= 0)
            return 0;
        *written += r;
    }
    return p != NULL && p->client >= 0;
}

int FlushFileBuffers(int h)
{
    return get(h, PIPE) != NULL;
}

int CloseHandle(int h)
{
    struct handle *p = h > 0 && h < MAX_HANDLES ? &handles[h] : NULL;
    if (!p || p->kind == FREE || p->kind == MEMORY)
        return 0;
    if (p->kind == PIPE) {
        DisconnectNamedPipe(h);
        close(p->listener);
        unlink(p->path);
    }
    p->kind = FREE;
    return 1;
}
