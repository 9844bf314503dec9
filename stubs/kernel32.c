/* Stand-in for Windows' kernel32 volume API, for running xPhoto under Mono on Linux.
   Each file <letter>.img in the folder named by $KERNEL32_DRIVES is served as drive <letter>:.
   A drive whose image another process holds an exclusive flock on is "in use": CreateFile fails.
   Only the functions xPhoto declares are exported. Build: cc -shared -fPIC -o libkernel32.so kernel32.c */
#include <dirent.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

#define INVALID_HANDLE_VALUE ((intptr_t)-1)
#define IOCTL_DISK_GET_DRIVE_GEOMETRY 0x70000
#define IOCTL_DISK_GET_LENGTH_INFO 0x7405C
#define HANDLE_BASE 0x1000 /* handles are fd + HANDLE_BASE, so they are never mistaken for 0 or -1 */

static const char *drives(void) {
    const char *dir = getenv("KERNEL32_DRIVES");
    return dir ? dir : ".";
}

/* Fills buf with "E:\", NUL, ... and a final NUL; returns the length without the final NUL. */
int GetLogicalDriveStrings(int size, char *buf) {
    char letters[27] = "";
    DIR *d = opendir(drives());
    struct dirent *e;
    while (d && (e = readdir(d)))
        if (strlen(e->d_name) == 5 && strcmp(e->d_name + 1, ".img") == 0 &&
            e->d_name[0] >= 'A' && e->d_name[0] <= 'Z')
            letters[e->d_name[0] - 'A'] = e->d_name[0];
    if (d) closedir(d);
    int n = 0;
    for (int i = 0; i < 26; i++)
        if (letters[i]) {
            if (n + 5 <= size) { buf[n] = letters[i]; buf[n + 1] = ':'; buf[n + 2] = '\\'; buf[n + 3] = 0; buf[n + 4] = 0; }
            n += 4;
        }
    return n + 1 > size ? n + 1 : n;
}

/* Opens \\.\E: read-only; fails while another process holds an exclusive lock on E.img. */
intptr_t CreateFile(const char *name, unsigned access, unsigned share, void *security,
                    unsigned disposition, unsigned flags, void *template_file) {
    char path[4096];
    if (strncmp(name, "\\\\.\\", 4) != 0 || strlen(name) != 6 || name[5] != ':') return INVALID_HANDLE_VALUE;
    snprintf(path, sizeof path, "%s/%c.img", drives(), name[4]);
    int fd = open(path, O_RDONLY);
    if (fd < 0) return INVALID_HANDLE_VALUE;
    if (flock(fd, LOCK_SH | LOCK_NB) != 0) { close(fd); return INVALID_HANDLE_VALUE; }
    return fd + HANDLE_BASE;
}

int SetFilePointerEx(intptr_t h, int64_t distance, int64_t *newPos, unsigned method) {
    off_t r = lseek((int)(h - HANDLE_BASE), distance, method == 0 ? SEEK_SET : method == 1 ? SEEK_CUR : SEEK_END);
    if (r < 0) return 0;
    if (newPos) *newPos = r;
    return 1;
}

int ReadFile(intptr_t h, void *buf, unsigned count, unsigned *nRead, void *overlapped) {
    ssize_t total = 0, r = 0;
    while (total < count && (r = read((int)(h - HANDLE_BASE), (char *)buf + total, count - total)) > 0) total += r;
    if (nRead) *nRead = (unsigned)total;
    return r >= 0;
}

/* Geometry: 512 bytes a sector; length: the image's size. */
int DeviceIoControl(intptr_t h, unsigned code, void *in, unsigned inSize, void *out, unsigned outSize,
                    unsigned *returned, void *overlapped) {
    struct stat st;
    if (fstat((int)(h - HANDLE_BASE), &st) != 0) return 0;
    int64_t size = st.st_size;
    if (code == IOCTL_DISK_GET_DRIVE_GEOMETRY && outSize >= 24) {
        int32_t g[4] = {12 /* fixed media */, 255, 63, 512};
        int64_t cylinders = size / (255 * 63 * 512);
        memcpy(out, &cylinders, 8);
        memcpy((char *)out + 8, g, 16);
        if (returned) *returned = 24;
        return 1;
    }
    if (code == IOCTL_DISK_GET_LENGTH_INFO && outSize >= 8) {
        memcpy(out, &size, 8);
        if (returned) *returned = 8;
        return 1;
    }
    return 0;
}

int CloseHandle(intptr_t h) {
    return close((int)(h - HANDLE_BASE)) == 0;
}
