/* Test helper: loaded with LD_PRELOAD, it makes every file system report 40 KB free (10 blocks of
   4 KB), for the launcher's disk-space guard. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <sys/statvfs.h>
#include <sys/vfs.h>

#define LOW(name, type) \
    int name(const char *path, struct type *s) \
    { \
        int (*real)(const char *, struct type *) = dlsym(RTLD_NEXT, #name); \
        int r = real(path, s); \
        if (r == 0) { s->f_bavail = s->f_bfree = 10; s->f_bsize = 4096; } \
        return r; \
    }

LOW(statvfs, statvfs)
LOW(statvfs64, statvfs64)
LOW(statfs, statfs)
LOW(statfs64, statfs64)
