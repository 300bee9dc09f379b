/* Stand-in for the Win32 calls that DorvaLia imports from kernel32.dll, for Linux under Mono.
 * Mono sends kernel32.dll imports to the process's own symbols, so this library is loaded with
 * LD_PRELOAD (see README). A mailslot \\.\mailslot\NAME is an AF_UNIX datagram socket at
 * $MAILSLOT_DIR/NAME (default /tmp/mailslot); datagrams keep message bounds as mailslots do.
 * LoadLibraryW, GetProcAddress and FreeLibrary are dlopen, dlsym and dlclose. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <sys/un.h>
#include <unistd.h>

#define INVALID_HANDLE_VALUE ((intptr_t)-1)

/* Fills addr with the socket path of a mailslot name; 0 when the path is too long. */
static int slot_address(const char *name, struct sockaddr_un *addr)
{
    const char *dir = getenv("MAILSLOT_DIR");
    const char *slot = strrchr(name, '\\');
    if (dir == NULL || *dir == '\0')
        dir = "/tmp/mailslot";
    mkdir(dir, 0777);
    memset(addr, 0, sizeof *addr);
    addr->sun_family = AF_UNIX;
    return snprintf(addr->sun_path, sizeof addr->sun_path, "%s/%s", dir, slot ? slot + 1 : name)
           < (int)sizeof addr->sun_path;
}

/* Binds the reading end; a stale socket file of that name is replaced. */
intptr_t CreateMailslot(const char *name, uint32_t max_size, uint32_t timeout, void *security)
{
    struct sockaddr_un addr;
    int fd;
    if (!slot_address(name, &addr) || (fd = socket(AF_UNIX, SOCK_DGRAM | SOCK_CLOEXEC, 0)) < 0)
        return INVALID_HANDLE_VALUE;
    unlink(addr.sun_path);
    if (bind(fd, (struct sockaddr *)&addr, sizeof addr) < 0) {
        close(fd);
        return INVALID_HANDLE_VALUE;
    }
    return fd;
}

/* Connects a writer to an existing mailslot; fails where none exists, as on Windows. */
intptr_t CreateFile(const char *name, uint32_t access, uint32_t share, int32_t security,
                    uint32_t disposition, int32_t flags, void *template_file)
{
    struct sockaddr_un addr;
    int fd;
    if (!slot_address(name, &addr) || (fd = socket(AF_UNIX, SOCK_DGRAM | SOCK_CLOEXEC, 0)) < 0)
        return INVALID_HANDLE_VALUE;
    if (connect(fd, (struct sockaddr *)&addr, sizeof addr) < 0) {
        close(fd);
        return INVALID_HANDLE_VALUE;
    }
    return fd;
}

/* next_size gets the size of the next waiting message, or -1 when none waits. */
int32_t GetMailslotInfo(intptr_t slot, int32_t max_size, int32_t *next_size, void *count, void *timeout)
{
    ssize_t size = recv((int)slot, NULL, 0, MSG_PEEK | MSG_TRUNC | MSG_DONTWAIT);
    *next_size = size < 0 ? -1 : (int32_t)size;
    return size >= 0 || errno == EAGAIN || errno == EWOULDBLOCK;
}

int32_t ReadFile(intptr_t file, void *buffer, int32_t size, intptr_t *read, int32_t overlapped)
{
    ssize_t got = recv((int)file, buffer, (size_t)size, 0);
    *read = got < 0 ? 0 : got;
    return got >= 0;
}

int32_t WriteFile(intptr_t file, const void *buffer, uint32_t size, uint32_t *written, void *overlapped)
{
    ssize_t sent = send((int)file, buffer, size, MSG_NOSIGNAL);
    *written = sent < 0 ? 0 : (uint32_t)sent;
    return sent >= 0;
}

/* The file name arrives as UTF-16 and goes to dlopen as UTF-8. */
void *LoadLibraryW(const uint16_t *name)
{
    char path[4096];
    size_t n = 0;
    for (; *name && n + 4 < sizeof path; name++) {
        uint32_t c = *name;
        if (c >= 0xD800 && c < 0xDC00 && name[1] >= 0xDC00 && name[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++name - 0xDC00);
        if (c < 0x80) {
            path[n++] = (char)c;
        } else if (c < 0x800) {
            path[n++] = (char)(0xC0 | c >> 6);
            path[n++] = (char)(0x80 | (c & 0x3F));
        } else if (c < 0x10000) {
            path[n++] = (char)(0xE0 | c >> 12);
            path[n++] = (char)(0x80 | (c >> 6 & 0x3F));
            path[n++] = (char)(0x80 | (c & 0x3F));
        } else {
            path[n++] = (char)(0xF0 | c >> 18);
            path[n++] = (char)(0x80 | (c >> 12 & 0x3F));
            path[n++] = (char)(0x80 | (c >> 6 & 0x3F));
            path[n++] = (char)(0x80 | (c & 0x3F));
        }
    }
    path[n] = '\0';
    return dlopen(path, RTLD_NOW);
}

void *GetProcAddress(void *module, const char *name)
{
    return dlsym(module, name);
}

int32_t FreeLibrary(void *module)
{
    return dlclose(module) == 0;
}
