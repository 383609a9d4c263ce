/*
 * Stand-in for the named-pipe calls of Windows' kernel32 that IpcIO (src/ipc.pipe.vb) declares,
 * for Mono on Linux, where there is no kernel32. Built into libkernel32.so beside Lanvevo.exe.
 *
 * A pipe \\.\pipe\NAME is a Unix-domain SOCK_SEQPACKET socket (it keeps message boundaries, as
 * PIPE_TYPE_MESSAGE does) bound in Linux's abstract namespace under that same name. All the
 * instances one process creates of a name share one listening socket, closed with the last of
 * them. Handles are small positive numbers; -1 is INVALID_HANDLE_VALUE. Each failure sets the
 * Win32 error code both in errno (Mono's Marshal.GetLastWin32Error reads errno after a Declare
 * call) and for GetLastError.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_TOO_MANY_OPEN_FILES 4
#define ERROR_INVALID_HANDLE 6
#define ERROR_BROKEN_PIPE 109
#define ERROR_PIPE_BUSY 231
#define ERROR_MORE_DATA 234
#define MAX_HANDLES 1024
#define MAX_NAMES 64

/* A pipe end: listener >= 0 for a server instance; fd is the connection, or -1. rest holds what
   ReadFile has not yet handed on of a message longer than the caller's buffer. */
typedef struct { int used, listener, fd; char *rest; int restlen, restoff; } pipe_handle;

static pipe_handle handles[MAX_HANDLES];
static struct { char name[sizeof(((struct sockaddr_un *)0)->sun_path)]; int fd, instances; } listeners[MAX_NAMES];
static int listener_count;
static pthread_mutex_t table_lock = PTHREAD_MUTEX_INITIALIZER;
static __thread int last_error;

static int fail(int code) { last_error = code; errno = code; return 0; }

static socklen_t pipe_address(const char *name, struct sockaddr_un *address) {
    size_t n = strlen(name);
    if (n > sizeof(address->sun_path) - 1) n = sizeof(address->sun_path) - 1;
    memset(address, 0, sizeof *address);
    address->sun_family = AF_UNIX;
    memcpy(address->sun_path + 1, name, n);   /* a leading NUL puts it in the abstract namespace */
    return offsetof(struct sockaddr_un, sun_path) + 1 + n;
}

static intptr_t new_handle(int listener, int fd) {
    intptr_t h = -1;
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < MAX_HANDLES && h < 0; i++)
        if (!handles[i].used) {
            handles[i] = (pipe_handle){1, listener, fd, NULL, 0, 0};
            h = i + 1;
        }
    pthread_mutex_unlock(&table_lock);
    if (h < 0) fail(ERROR_TOO_MANY_OPEN_FILES);
    return h;
}

static pipe_handle *open_handle(intptr_t h) {
    if (h >= 1 && h <= MAX_HANDLES && handles[h - 1].used) return &handles[h - 1];
    fail(ERROR_INVALID_HANDLE);
    return NULL;
}

static pipe_handle *connected(intptr_t h) {
    pipe_handle *p = open_handle(h);
    if (p && p->fd >= 0) return p;
    fail(ERROR_INVALID_HANDLE);
    return NULL;
}

static void drop_connection(pipe_handle *p) {
    if (p->fd >= 0) close(p->fd);
    free(p->rest);
    p->fd = -1;
    p->rest = NULL;
}

intptr_t CreateNamedPipeA(const char *name, int open_mode, int pipe_mode, int max_instances,
                          int out_buffer_size, int in_buffer_size, int default_timeout, void *security) {
    int listener = -1, i;
    pthread_mutex_lock(&table_lock);
    for (i = 0; i < listener_count && listener < 0; i++)
        if (strcmp(listeners[i].name, name) == 0) listener = listeners[i].fd;
    if (listener >= 0) {
        listeners[i - 1].instances++;
    } else if (listener_count < MAX_NAMES) {
        struct sockaddr_un address;
        socklen_t length = pipe_address(name, &address);
        int fd = socket(AF_UNIX, SOCK_SEQPACKET | SOCK_CLOEXEC | SOCK_NONBLOCK, 0);
        if (fd >= 0 && bind(fd, (struct sockaddr *)&address, length) == 0 && listen(fd, max_instances) == 0) {
            snprintf(listeners[listener_count].name, sizeof listeners[0].name, "%s", name);
            listeners[listener_count].instances = 1;
            listeners[listener_count++].fd = listener = fd;
        } else if (fd >= 0) {
            close(fd);
        }
    }
    pthread_mutex_unlock(&table_lock);
    if (listener < 0) {
        fail(ERROR_PIPE_BUSY);   /* another process serves this name */
        return -1;
    }
    return new_handle(listener, -1);
}

/* Mono's, where the program runs under Mono: true once the runtime ends the program. */
extern int mono_runtime_is_shutting_down(void) __attribute__((weak));

/* Waits until fd has something to read, or until the program ends. A signal does not end the wait
   (Mono's collector sends them to all threads); Mono's signal to end the thread at the program's
   end may come just before the wait begins, so the wait looks every 100 ms whether Mono ends the
   program. */
static int wait_readable(int fd) {
    struct pollfd ready = {fd, POLLIN, 0};
    while (poll(&ready, 1, 100) <= 0)
        if (mono_runtime_is_shutting_down && mono_runtime_is_shutting_down()) return 0;
    return 1;
}

/* Blocks until a client connects to the instance; fails when the program ends. */
int ConnectNamedPipe(intptr_t h, void *overlapped) {
    pipe_handle *p = open_handle(h);
    if (!p || p->listener < 0) return fail(ERROR_INVALID_HANDLE);
    int fd;
    do {
        if (!wait_readable(p->listener)) return fail(ERROR_BROKEN_PIPE);
        fd = accept4(p->listener, NULL, NULL, SOCK_CLOEXEC);
    } while (fd < 0 && errno == EAGAIN);   /* another instance of the name took the client */
    if (fd < 0) return fail(ERROR_BROKEN_PIPE);
    p->fd = fd;
    return 1;
}

int DisconnectNamedPipe(intptr_t h) {
    pipe_handle *p = connected(h);
    if (!p) return 0;
    drop_connection(p);
    return 1;
}

int CloseHandle(intptr_t h) {
    pipe_handle *p = open_handle(h);
    if (!p) return 0;
    drop_connection(p);
    pthread_mutex_lock(&table_lock);
    for (int i = 0; i < listener_count; i++)
        if (listeners[i].fd == p->listener && --listeners[i].instances == 0) {
            close(listeners[i].fd);
            listeners[i] = listeners[--listener_count];
        }
    p->used = 0;
    pthread_mutex_unlock(&table_lock);
    return 1;
}

int GetLastError(void) { return last_error; }

int FlushFileBuffers(intptr_t h) { return connected(h) ? 1 : 0; }

/* Tells only how many bytes wait; the caller's buffer is not filled. */
int PeekNamedPipe(intptr_t h, void *buffer, int buffer_size, uint32_t *bytes_read,
                  uint32_t *total_bytes_avail, uint32_t *bytes_left_this_message) {
    pipe_handle *p = connected(h);
    int avail = 0;
    if (!p) return 0;
    if (p->rest) avail = p->restlen - p->restoff;
    else if (ioctl(p->fd, FIONREAD, &avail) < 0) return fail(ERROR_BROKEN_PIPE);
    if (total_bytes_avail) *total_bytes_avail = avail;
    return 1;
}

/* Hands on one message; one longer than the buffer comes in parts, each but the last failing
   with ERROR_MORE_DATA. */
int ReadFile(intptr_t h, char *buffer, int size, int *bytes_read, intptr_t overlapped) {
    pipe_handle *p = connected(h);
    *bytes_read = 0;
    if (!p) return 0;
    if (!p->rest) {
        ssize_t length, got;
        length = wait_readable(p->fd) ? recv(p->fd, NULL, 0, MSG_PEEK | MSG_TRUNC) : -1;
        if (length <= 0) return fail(ERROR_BROKEN_PIPE);
        p->rest = malloc(length);
        got = recv(p->fd, p->rest, length, 0);
        if (got <= 0) {
            free(p->rest);
            p->rest = NULL;
            return fail(ERROR_BROKEN_PIPE);
        }
        p->restlen = got;
        p->restoff = 0;
    }
    int n = p->restlen - p->restoff < size ? p->restlen - p->restoff : size;
    memcpy(buffer, p->rest + p->restoff, n);
    p->restoff += n;
    *bytes_read = n;
    if (p->restoff < p->restlen) return fail(ERROR_MORE_DATA);
    free(p->rest);
    p->rest = NULL;
    return 1;
}

int WriteFile(intptr_t h, const char *buffer, int size, int *bytes_written, intptr_t overlapped) {
    pipe_handle *p = connected(h);
    ssize_t sent;
    *bytes_written = 0;
    if (!p) return 0;
    sent = send(p->fd, buffer, size, MSG_NOSIGNAL);
    if (sent < 0) return fail(ERROR_BROKEN_PIPE);
    *bytes_written = sent;
    return 1;
}

/* Connects as a client. */
intptr_t CreateFileA(const char *name, int desired_access, int share_mode, void *security,
                     int creation_disposition, int flags_and_attributes, int template_file) {
    struct sockaddr_un address;
    socklen_t length = pipe_address(name, &address);
    int fd = socket(AF_UNIX, SOCK_SEQPACKET | SOCK_CLOEXEC | SOCK_NONBLOCK, 0), r = -1;
    if (fd >= 0) r = connect(fd, (struct sockaddr *)&address, length);
    if (r < 0) {
        int code = errno == EAGAIN ? ERROR_PIPE_BUSY : ERROR_FILE_NOT_FOUND;   /* EAGAIN: backlog full */
        if (fd >= 0) close(fd);
        fail(code);
        return -1;
    }
    fcntl(fd, F_SETFL, fcntl(fd, F_GETFL) & ~O_NONBLOCK);
    intptr_t h = new_handle(-1, fd);
    if (h < 0) close(fd);
    return h;
}

/* Answers whether a server listens on the name, from /proc/net/unix, without connecting to it. */
int WaitNamedPipeA(const char *name, int timeout) {
    char line[512], path[300], wanted[300];
    unsigned long flags;
    int found = 0;
    FILE *f = fopen("/proc/net/unix", "r");
    snprintf(wanted, sizeof wanted, "@%s", name);
    while (f && !found && fgets(line, sizeof line, f))
        found = sscanf(line, "%*s %*s %*s %lx %*s %*s %*s %299s", &flags, path) == 2 &&
                (flags & 0x10000) && strcmp(path, wanted) == 0;   /* 0x10000: listening */
    if (f) fclose(f);
    if (!found) fail(ERROR_FILE_NOT_FOUND);
    return found;
}
